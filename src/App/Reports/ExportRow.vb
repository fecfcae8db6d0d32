Namespace App.Reports
''' <summary>
''' One row of the questions export.
''' </summary>
Public Class ExportRow
    ''' <summary>
    ''' Every field is a string, so each value, Required included, is held as text rather than in
    ''' the typed form Question uses.
    ''' </summary>
    Public QuestionnaireSetName As String
    Public QuestionnaireName As String
    Public SectionName As String
    Public Number As String
    Public VariableNames As String
    Public QuestionText As String
    Public DataType As String
    Public Range As String
    Public AllowedValues As String
    Public Required As String
    Public VariableScope As String
    Public DataTableName As String
End Class
End Namespace
