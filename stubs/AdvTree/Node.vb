' Stands in for the commercial tree control's Node: a node of the tree, with its children, its text,
' its style and the object it carries. Only the members that the program calls are here.
Namespace DevComponents.AdvTree
Public Class Node
    Private _text As String = ""
    Private _style As ElementStyle
    Friend ExpandedValue As Boolean
    Friend Collection As NodeCollection
    Friend View As TreeNode

    Public ReadOnly Property Nodes As NodeCollection
    Public Property Tag As Object
    Public Property ImageKey As String

    Public Sub New()
        Nodes = New NodeCollection(Me)
    End Sub

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = value
            If View IsNot Nothing Then View.Text = value
        End Set
    End Property

    Public Property Style As ElementStyle
        Get
            Return _style
        End Get
        Set(value As ElementStyle)
            _style = value
            ' Only the style's text colour reaches the shown node in this stub; the control's own
            ' ElementStyle also carries settings such as back colour and font.
            If View IsNot Nothing Then View.ForeColor = TextColor
        End Set
    End Property

    Friend ReadOnly Property TextColor As Color
        Get
            Return If(_style Is Nothing, Color.Empty, _style.TextColor)
        End Get
    End Property

    Public Property Expanded As Boolean
        Get
            Return If(View Is Nothing, ExpandedValue, View.IsExpanded)
        End Get
        Set(value As Boolean)
            ExpandedValue = value
            If View Is Nothing Then Return
            If value Then View.Expand() Else View.Collapse()
        End Set
    End Property

    Public ReadOnly Property Parent As Node
        Get
            Return If(Collection Is Nothing, Nothing, Collection.Owner)
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            Return If(Collection Is Nothing, -1, Collection.IndexOf(Me))
        End Get
    End Property

    Public ReadOnly Property Level As Integer
        Get
            Return If(Parent Is Nothing, 0, Parent.Level + 1)
        End Get
    End Property

    Public ReadOnly Property PrevNode As Node
        Get
            Return If(Index > 0, Collection(Index - 1), Nothing)
        End Get
    End Property

    Public ReadOnly Property NextNode As Node
        Get
            Return If(Collection IsNot Nothing AndAlso Index < Collection.Count - 1, Collection(Index + 1), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The tree control that shows this node, Nothing while the node is not in one.
    ''' </summary>
    Friend ReadOnly Property TreeControl As AdvTree
        Get
            If Collection Is Nothing Then Return Nothing
            Return If(Collection.Owner Is Nothing, Collection.Tree, Collection.Owner.TreeControl)
        End Get
    End Property
End Class
End Namespace
