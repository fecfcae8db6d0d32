Namespace App.Reports
''' <summary>
''' One row of the variables report.
''' </summary>
Public Class ReportRow
    Public AlH As String
    Public Klh As String
    Public Alo As String
    Public slO As String
    Public Ll5 As String
    Public WlD As String
    Public KlN As String
End Class
End Namespace
