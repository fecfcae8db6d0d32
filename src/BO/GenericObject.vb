Namespace BO
''' <summary>
''' The base of every object of a study. Parent is kept out of both serializations, so that a
''' node's memento does not carry the whole study.
''' </summary>
<Serializable()>
Public Class GenericObject
    <NonSerialized()>
    Private _parent As GenericObject

    Public Property Name As String
    Public Property DataTableName As String
    Public Property Guid As System.Guid = System.Guid.NewGuid()
    Public Property Variables As New List(Of Variable)
    Public Property SectionItems As New List(Of SectionItem)

    Public ReadOnly Property Parent As GenericObject
        Get
            Return _parent
        End Get
    End Property

    Public Sub SetParent(ByVal value As GenericObject)
        _parent = value
    End Sub

    Public Overridable ReadOnly Property HasVariables As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property HasSectionItems As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
