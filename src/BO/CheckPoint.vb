Namespace BO
<Serializable()>
Public Class CheckPoint
    Inherits SectionItem

    Public Property Condition As String
    Public Property BranchIf As Boolean

    ''' <summary>
    ''' Unlike Information and Question, a CheckPoint reports that it holds section items, as a
    ''' Section does.
    ''' </summary>
    Public Overrides ReadOnly Property HasSectionItems As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
