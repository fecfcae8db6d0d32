Namespace BO
<Serializable()>
Public Class Study
    Inherits GenericObject

    Public Property QuestionnarieSets As New List(Of QuestionnaireSet)
    Public Property Version As String
    Public Property lastModification As Date
    Public Property LegalValuesTables As New List(Of LegalValuesTable)

    ''' <summary>
    ''' The legal-value table of the open study with that name; Nothing when there is none.
    ''' </summary>
    Public Shared Function GetLegalValuesByName(ByVal name As String) As LegalValuesTable
        Return ContextClass.Study.LegalValuesTables.Find(Function(table) table.Name = name)
    End Function
End Class
End Namespace
