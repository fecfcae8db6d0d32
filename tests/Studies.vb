Imports ResourceLookup

''' <summary>
''' Builds the studies that the tests work on, and the program's window that sets up the tree.
''' </summary>
Module Studies
    Private shown As MainForm

    ''' <summary>
    ''' The program's window, shown once, so that the tree and its styles are set up as at start.
    ''' </summary>
    Function Window() As MainForm
        If shown Is Nothing Then
            shown = New MainForm()
            shown.Show()
        End If
        Return shown
    End Function

    Function NewQuestion(ByVal name As String, Optional ByVal template As String = "", Optional ByVal table As String = Nothing) As BO.Question
        Return New BO.Question With {.Name = name, .VariableName = name.ToUpper(), .ScreenTemplate = template, .LegalValueTable = table}
    End Function

    Function NewTable(ByVal name As String, ByVal count As Integer) As BO.LegalValuesTable
        Dim table As New BO.LegalValuesTable With {.Name = name}
        For value As Integer = 1 To count
            table.LegalValues.Add(New BO.LegalValueItem With {.Text = "value" & value, .Value = value, .ShortName = "v" & value})
        Next
        Return table
    End Function

    ''' <summary>
    ''' Study > Set (variable SV) > Quest (variable QV) > section A (variable AV; q1 required, i2,
    ''' c3 holding q31) and section B (q4). Parents are set and the study is the open one.
    ''' </summary>
    Function NewStudy() As BO.Study
        Dim checkPoint As New BO.CheckPoint With {.Name = "c3"}
        checkPoint.SectionItems.Add(NewQuestion("q31"))
        Dim sectionA As New BO.Section With {.Name = "A"}
        sectionA.Variables.Add(New BO.Variable With {.VariableName = "AV"})
        Dim q1 As BO.Question = NewQuestion("q1")
        q1.Required = True
        sectionA.SectionItems.AddRange({q1, New BO.Information With {.Name = "i2"}, checkPoint})
        Dim sectionB As New BO.Section With {.Name = "B"}
        sectionB.SectionItems.Add(NewQuestion("q4"))
        Dim questionnaire As New BO.Questionnaire With {.Name = "Quest"}
        questionnaire.Variables.Add(New BO.Variable With {.VariableName = "QV"})
        questionnaire.Sections.AddRange({sectionA, sectionB})
        Dim questionnaireSet As New BO.QuestionnaireSet With {.Name = "Set"}
        questionnaireSet.Variables.Add(New BO.Variable With {.VariableName = "SV"})
        questionnaireSet.Questionnaires.Add(questionnaire)
        Dim study As New BO.Study With {.Name = "Study", .Version = "1"}
        study.QuestionnarieSets.Add(questionnaireSet)
        Return Open(study)
    End Function

    Function Open(ByVal study As BO.Study) As BO.Study
        MainForm.SetParents(study)
        BO.ContextClass.Study = study
        Return study
    End Function

    Function SectionOf(ByVal study As BO.Study, ByVal index As Integer) As BO.Section
        Return study.QuestionnarieSets(0).Questionnaires(0).Sections(index)
    End Function

    Function Names(ByVal objects As IEnumerable(Of BO.GenericObject)) As String()
        Return objects.Select(Function(item) item.Name).ToArray()
    End Function
End Module
