Namespace App.Reports
''' <summary>
''' One row of the questions export.
''' </summary>
Public Class ExportRow
    Public Ulw As String
    Public MlU As String
    Public UlV As String
    Public Rlb As String
    Public Mlm As String
    Public Gl4 As String
    Public ClW As String
    Public llt As String
    Public zlj As String
    Public blk As String
    Public KlR As String
    Public ulG As String
End Class
End Namespace
