' Stands in for the commercial tree control's node collection: the children of a node, or the top
' nodes of a tree. A change is shown at once by the tree that holds the collection.
Namespace DevComponents.AdvTree
Public Class NodeCollection
    Implements IEnumerable(Of Node)

    Private ReadOnly items As New List(Of Node)
    Friend ReadOnly Owner As Node
    Friend Tree As AdvTree

    Friend Sub New(ByVal owner As Node)
        Me.Owner = owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return items.Count
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As Node
        Get
            Return items(index)
        End Get
        Set(value As Node)
            items(index).Collection = Nothing
            items(index) = value
            value.Collection = Me
            Changed()
        End Set
    End Property

    Public Sub Add(ByVal node As Node)
        Insert(items.Count, node)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal node As Node)
        items.Insert(index, node)
        node.Collection = Me
        Changed()
    End Sub

    Public Sub Remove(ByVal node As Node)
        items.Remove(node)
        node.Collection = Nothing
        Changed()
    End Sub

    Public Sub Clear()
        For Each node As Node In items
            node.Collection = Nothing
        Next
        items.Clear()
        Changed()
    End Sub

    ''' <summary>
    ''' Orders the nodes by their Text.
    ''' </summary>
    Public Sub Sort()
        items.Sort(Function(x, y) String.Compare(x.Text, y.Text, StringComparison.CurrentCulture))
        Changed()
    End Sub

    Friend Function IndexOf(ByVal node As Node) As Integer
        Return items.IndexOf(node)
    End Function

    Private Sub Changed()
        Dim control As AdvTree = If(Owner Is Nothing, Tree, Owner.TreeControl)
        If control IsNot Nothing Then control.ShowNodes()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
        Return items.GetEnumerator()
    End Function

    Private Function GetEnumeratorOfObjects() As IEnumerator Implements IEnumerable.GetEnumerator
        Return items.GetEnumerator()
    End Function
End Class
End Namespace
