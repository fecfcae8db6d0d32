Namespace App.Reports
''' <summary>
''' One row of the variables report.
''' </summary>
Public Class ReportRow
    Public DataTableNames As String
    Public DataType As String
    Public AllowedValues As String
    Public Locations As String
    Public QuestionText As String
    Public Range As String
    Public VariableName As String
End Class
End Namespace
