''' <summary>
''' Checks the business objects apart from the form: the legal-value lookup through the open study,
''' a question's round trip through a variable with its data, scope and parent, and the mapping from
''' owner type to scope.
''' </summary>
Public Class BusinessObjectTests

    <Test>
    Public Sub GetLegalValuesByName_FindsTheOpenStudysTableOrNothing()
        Dim study As BO.Study = NewStudy()
        Dim table As BO.LegalValuesTable = NewTable("YesNo", 2)
        study.LegalValuesTables.AddRange({NewTable("Other", 1), table})

        ' The lookup reads ContextClass.Study, not a study passed in, and returns the very table
        ' added, not the one before it.
        Assert.That(BO.Study.GetLegalValuesByName("YesNo"), [Is].SameAs(table))
        Assert.That(BO.Study.GetLegalValuesByName("Missing"), [Is].Null)
    End Sub

    <Test>
    Public Sub QuestionTurnedIntoVariableAndBack_KeepsItsDataScopeAndParent()
        Dim study As BO.Study = NewStudy()
        Dim question As BO.Question = NewQuestion("age", "_t", "Ages")
        question.AbsoluteMinimum = "1"
        question.Required = True
        question.Visible = False

        ' The scope and parent are set between the two conversions because ToQuestion must carry
        ' both into the new question.
        Dim variable As New BO.Variable(question)
        variable.SetVariableScope(GetType(BO.Questionnaire))
        variable.SetParent(SectionOf(study, 0))
        Dim back As BO.Question = variable.ToQuestion()

        Assert.That(variable.ToString(), [Is].EqualTo("AGE"))
        Assert.That({back.Name, back.VariableName, back.ScreenTemplate, back.LegalValueTable, back.AbsoluteMinimum},
                    [Is].EqualTo({"age", "AGE", "_t", "Ages", "1"}))
        ' Visible False shows that the copy overrides the True default on both types.
        Assert.That(back.Required AndAlso Not back.Visible)
        Assert.That(back.VariableScope, [Is].EqualTo(BO.VariableScopes.Instrument))
        Assert.That(back.Parent, [Is].SameAs(SectionOf(study, 0)))
    End Sub

    <Test>
    Public Sub SetVariableScope_FollowsTheOwnersType()
        Dim variable As New BO.Variable()
        variable.SetVariableScope(GetType(BO.Section))
        Assert.That(variable.VariableScope, [Is].EqualTo(BO.VariableScopes.Section))
        variable.SetVariableScope(GetType(BO.Questionnaire))
        Assert.That(variable.VariableScope, [Is].EqualTo(BO.VariableScopes.Instrument))
        variable.SetVariableScope(GetType(BO.QuestionnaireSet))
        Assert.That(variable.VariableScope, [Is].EqualTo(BO.VariableScopes.QuestionnaireSet))
    End Sub

End Class
