Namespace BO
<Serializable()>
Public Class LegalValuesTable
    ''' <summary>
    ''' Study.GetLegalValuesByName matches on Name and returns the first table that has it.
    ''' </summary>
    Public Property Name As String
    Public Property LegalValues As New List(Of LegalValueItem)

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
