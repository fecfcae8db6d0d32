Namespace BO
<Serializable()>
Public Class LegalValueItem
    Public Property Text As String
    ''' <summary>
    ''' WriteTables prints this number after the text, separated by a tab.
    ''' </summary>
    Public Property Value As Integer
    Public Property ShortName As String
    Public Property Hidden As Boolean
End Class
End Namespace
