' Stands in for the commercial tree control: a TreeView that mirrors its Node tree, keeps the
' selected node, and tells its owner when the user drags a node onto another.
Namespace DevComponents.AdvTree
Public Class AdvTree
    Inherits TreeView

    Public Shadows ReadOnly Property Nodes As New NodeCollection(Nothing)
    Public ReadOnly Property Styles As New ElementStyleCollection

    ''' <summary>
    ''' Raised when the user drops the dragged node on the target node.
    ''' </summary>
    Public Event NodeDrop(ByVal node As Node, ByVal target As Node)

    Public Sub New()
        Nodes.Tree = Me
        AllowDrop = True
    End Sub

    Public Shadows Property SelectedNode As Node
        Get
            Return If(MyBase.SelectedNode Is Nothing, Nothing, CType(MyBase.SelectedNode.Tag, Node))
        End Get
        Set(value As Node)
            MyBase.SelectedNode = If(value Is Nothing, Nothing, value.View)
        End Set
    End Property

    ''' <summary>
    ''' Builds the shown tree anew from the Node tree.
    ''' </summary>
    Friend Sub ShowNodes()
        BeginUpdate()
        KeepExpanded(MyBase.Nodes)
        MyBase.Nodes.Clear()
        For Each node As Node In Nodes
            ShowNode(node, MyBase.Nodes)
        Next
        EndUpdate()
    End Sub

    Private Sub ShowNode(ByVal node As Node, ByVal shown As TreeNodeCollection)
        node.View = New TreeNode(node.Text) With {.Tag = node, .ForeColor = node.TextColor}
        shown.Add(node.View)
        For Each child As Node In node.Nodes
            ShowNode(child, node.View.Nodes)
        Next
        If node.ExpandedValue Then node.View.Expand()
    End Sub

    ''' <summary>
    ''' Takes over what the user expanded or collapsed in the shown tree.
    ''' </summary>
    Private Shared Sub KeepExpanded(ByVal shown As TreeNodeCollection)
        For Each view As TreeNode In shown
            CType(view.Tag, Node).ExpandedValue = view.IsExpanded
            KeepExpanded(view.Nodes)
        Next
    End Sub

    Protected Overrides Sub OnItemDrag(ByVal e As ItemDragEventArgs)
        MyBase.OnItemDrag(e)
        DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        MyBase.OnDragOver(e)
        e.Effect = DragDropEffects.Move
    End Sub

    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        Dim dragged As TreeNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
        Dim target As TreeNode = GetNodeAt(PointToClient(New Point(e.X, e.Y)))
        If dragged IsNot Nothing AndAlso target IsNot Nothing Then RaiseEvent NodeDrop(CType(dragged.Tag, Node), CType(target.Tag, Node))
    End Sub
End Class
End Namespace
