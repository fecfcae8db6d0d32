Namespace BO
<Serializable()>
Public Class Question
    Inherits SectionItem

    ''' <summary>
    ''' Variable has a like-named property for each of these, copied by its constructor and by
    ''' ToQuestion, so a property added here must be added there too.
    ''' </summary>
    Public Property DataType As String = String.Empty
    Public Property ScreenTemplate As String = String.Empty
    Public Property LegalValueTable As String
    Public Property VariableName As String
    Public Property GroupText As String
    Public Property AbsoluteMinimum As String
    Public Property AbsoluteMaximum As String
    Public Property Required As Boolean
    Public Property Visible As Boolean = True
    Public Property VariableScope As VariableScopes
End Class
End Namespace
