Imports App.Survey.Tree
Imports TreeViewState

Public Class SurveyTreeTests

    ''' <summary>
    ''' The study's tree, built the way the program builds it.
    ''' </summary>
    Private Function NewTree(ByVal study As BO.Study) As SurveyTreeNode
        ' Called only for its effect: the window is shown once, so the tree and its styles are set
        ' up before any node is built.
        Window()
        Dim root As New SurveyTreeNode(study)
        ' PopulateChildNodes builds the whole subtree, including the Parameter groups and the
        ' numbered items.
        root.PopulateChildNodes()
        Return root
    End Function

    Private Function Node(ByVal root As SurveyTreeNode, ParamArray path As Integer()) As SurveyTreeNode
        Dim current As DevComponents.AdvTree.Node = root
        For Each index As Integer In path
            ' Each index selects a child of the current node. An index out of range throws, and so
            ' does the CType below if the last node is not a SurveyTreeNode.
            current = current.Nodes(index)
        Next
        Return CType(current, SurveyTreeNode)
    End Function

    Private Function Texts(ByVal node As SurveyTreeNode) As String()
        Return node.Nodes.Select(Function(child) child.Text).ToArray()
    End Function

    <Test>
    Public Sub PopulateChildNodes_PutsTheParameterGroupFirstAndNumbersTheItems()
        Dim root As SurveyTreeNode = NewTree(NewStudy())
        ' Path 0, 1, 1 is the set, then the questionnaire (index 1, after the set's Parameter
        ' group), then section A (index 1, after the questionnaire's group).
        Dim sectionA As SurveyTreeNode = Node(root, 0, 1, 1)

        Assert.That(Texts(Node(root, 0, 1)), [Is].EqualTo({"Parameter", "A", "B"}))
        Assert.That(Texts(Node(sectionA, 0)), [Is].EqualTo({"AV"}))
        Assert.That(Texts(sectionA), [Is].EqualTo({"Parameter", "1 q1", "2 i2", "3 c3"}))
        Assert.That(Texts(Node(sectionA, 3)), [Is].EqualTo({"3:1 q31"}))
        ' q1 is Required, so it gets the RequiredQuestion style. q31 is not required, and its
        ' style stays Nothing.
        Assert.That(Node(sectionA, 1).Style.Name, [Is].EqualTo("RequiredQuestion"))
        Assert.That(Node(sectionA, 3, 0).Style, [Is].Null)
    End Sub

    <Test>
    Public Sub RefreshAppearance_StopsAtTheSections()
        Window()
        Dim root As New SurveyTreeNode(NewStudy())
        ' RefreshAppearance, called without PopulateChildNodes, builds nodes only down to the
        ' sections: it adds no Parameter groups and no items.
        root.RefreshAppearance()

        Assert.That(Texts(Node(root, 0)), [Is].EqualTo({"Quest"}))
        Assert.That(Texts(Node(root, 0, 0)), [Is].EqualTo({"A", "B"}))
        Assert.That(Node(root, 0, 0, 0).Nodes.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub CanAcceptChild_FollowsTheKindOfTheObjects()
        Dim root As SurveyTreeNode = NewTree(NewStudy())
        Dim questionnaire As SurveyTreeNode = Node(root, 0, 1)
        Dim sectionA As SurveyTreeNode = Node(questionnaire, 1)
        Dim group As SurveyTreeNode = Node(sectionA, 0)

        ' Each pair differs in the kinds of node involved. The results do not follow how deep a
        ' node sits or where it stands.
        Assert.That(Node(sectionA, 1).CanAcceptChild(group), [Is].True)
        Assert.That(Node(group, 0).CanAcceptChild(Node(sectionA, 3)), [Is].True)
        Assert.That(Node(sectionA, 2).CanAcceptChild(group), [Is].False)
        Assert.That(Node(sectionA, 3).CanAcceptChild(group), [Is].False)
        Assert.That(sectionA.CanAcceptChild(group), [Is].False)
        Assert.That(Node(sectionA, 1).CanAcceptChild(Node(sectionA, 2)), [Is].False)
        Assert.That(sectionA.CanAcceptChild(questionnaire), [Is].True)
        Assert.That(sectionA.CanAcceptChild(Node(root, 0)), [Is].False)
        Assert.That(questionnaire.CanAcceptChild(Node(root, 0)), [Is].True)
        Assert.That(Node(root, 0).CanAcceptChild(root), [Is].True)
        ' The study node accepts nothing of its own kind.
        Assert.That(root.CanAcceptChild(root), [Is].False)
    End Sub

    <Test>
    Public Sub IsDescendantOf_IsTrueForTheNodeAndWhatLiesUnderIt()
        Dim root As SurveyTreeNode = NewTree(NewStudy())
        Dim sectionA As SurveyTreeNode = Node(root, 0, 1, 1)

        Assert.That(sectionA.IsDescendantOf(sectionA), [Is].True)
        ' The call is true when the argument is the node itself or lies anywhere below it. q31
        ' sits two levels under section A.
        Assert.That(sectionA.IsDescendantOf(Node(sectionA, 3, 0)), [Is].True)
        Assert.That(sectionA.IsDescendantOf(Node(root, 0, 1)), [Is].False)
        ' Path 0, 1, 2, 1 is q4 in section B, a cousin of section A rather than a node below it.
        Assert.That(sectionA.IsDescendantOf(Node(root, 0, 1, 2, 1)), [Is].False)
    End Sub

    <Test>
    Public Sub SyncToModel_WritesTheMovedOrderBackAndRenumbers()
        Dim study As BO.Study = NewStudy()
        Dim root As SurveyTreeNode = NewTree(study)
        Dim sectionA As SurveyTreeNode = Node(root, 0, 1, 1)
        Dim information As SurveyTreeNode = Node(sectionA, 2)

        ' Moving the node in the tree alone leaves the model unchanged until SyncToModel copies
        ' the tree's order back.
        sectionA.Nodes.Remove(information)
        sectionA.Nodes.Add(information)
        sectionA.SyncToModel()

        Assert.That(Names(SectionOf(study, 0).SectionItems), [Is].EqualTo({"q1", "c3", "i2"}))
        Assert.That(Texts(sectionA), [Is].EqualTo({"Parameter", "1 q1", "2 c3", "3 i2"}))
        ' c3 is now item 2, so its child is renumbered 2:1.
        Assert.That(Texts(Node(sectionA, 2)), [Is].EqualTo({"2:1 q31"}))
    End Sub

    <Test>
    Public Sub SyncToModel_TurnsQuestionsInAParameterGroupIntoVariablesAndBack()
        Dim study As BO.Study = NewStudy()
        Dim root As SurveyTreeNode = NewTree(study)
        Dim sectionA As SurveyTreeNode = Node(root, 0, 1, 1)
        Dim sectionB As SurveyTreeNode = Node(root, 0, 1, 2)
        Dim question As SurveyTreeNode = Node(sectionB, 1)
        Dim variable As SurveyTreeNode = Node(sectionA, 0, 0)

        sectionB.Nodes.Remove(question)
        ' The nodes are swapped: q4 goes into section A's Parameter group, and AV goes among
        ' section B's items.
        sectionA.Nodes(0).Nodes.Add(question)
        sectionA.Nodes(0).Nodes.Remove(variable)
        sectionB.Nodes.Add(variable)
        sectionB.SyncToModel()
        ' Each SyncToModel writes back only its own node's children, so both the section and the
        ' group have to be synced.
        Node(sectionA, 0).SyncToModel()

        Dim turned As BO.Variable = SectionOf(study, 0).Variables.Single()
        ' The question becomes a Variable that keeps its variable name, "Q4", which NewQuestion
        ' made by upper-casing "q4". It takes section scope and section A as its parent.
        Assert.That(turned.VariableName, [Is].EqualTo("Q4"))
        Assert.That(turned.VariableScope, [Is].EqualTo(BO.VariableScopes.Section))
        Assert.That(turned.Parent, [Is].SameAs(SectionOf(study, 0)))
        ' The tree node now holds the new Variable object, not the old question.
        Assert.That(question.GetGenericObject(), [Is].SameAs(turned))
        Dim stored As BO.Question = CType(SectionOf(study, 1).SectionItems.Single(), BO.Question)
        ' AV in turn becomes a question in section B and keeps its variable name.
        Assert.That(stored.VariableName, [Is].EqualTo("AV"))
        Assert.That(variable.GetGenericObject().Parent, [Is].SameAs(SectionOf(study, 1)))
    End Sub

    <Test>
    Public Sub NodeSerializer_OfTheRootOrATopNode_BringsTheModelBack()
        Dim study As BO.Study = NewStudy()
        Dim root As SurveyTreeNode = NewTree(study)
        ' Both snapshots are taken before any change, so restoring them later undoes the reorder
        ' made below.
        Dim rootMemento As New NodeSerializer(root)
        Dim setMemento As New NodeSerializer(Node(root, 0))
        Dim questionnaire As SurveyTreeNode = Node(root, 0, 1)
        Dim sectionA As SurveyTreeNode = Node(questionnaire, 1)
        questionnaire.Nodes.Remove(sectionA)
        questionnaire.Nodes.Add(sectionA)
        questionnaire.SyncToModel()
        Assert.That(Names(study.QuestionnarieSets(0).Questionnaires(0).Sections), [Is].EqualTo({"B", "A"}))

        ' Restoring the set's snapshot replaces the set in the model. The node at that place holds
        ' the same set object, with its sections back in the order A, B.
        setMemento.SetNodeAtPath(root)
        Dim restoredSet As BO.QuestionnaireSet = study.QuestionnarieSets.Single()
        Assert.That(restoredSet, [Is].SameAs(Node(root, 0).GetGenericObject()))
        Assert.That(Names(restoredSet.Questionnaires(0).Sections), [Is].EqualTo({"A", "B"}))

        Dim restored As SurveyTreeNode = root
        ' This call swaps the passed variable for a rebuilt node, which is why the test passes a
        ' copy of root and then checks that the result is a different node.
        rootMemento.SetNodeAtPath(restored)
        Dim restoredStudy As BO.Study = CType(restored.GetGenericObject(), BO.Study)
        Dim restoredA As BO.Section = SectionOf(restoredStudy, 0)
        Assert.That(restored, [Is].Not.SameAs(root))
        Assert.That(Names(restoredA.SectionItems), [Is].EqualTo({"q1", "i2", "c3"}))
        ' The rebuilt model has its parents set again, down to q31 inside c3.
        Assert.That(restoredA.SectionItems(2).SectionItems(0).Parent, [Is].SameAs(restoredA.SectionItems(2)))
        Assert.That(Texts(Node(restored, 0, 1, 1)), [Is].EqualTo({"Parameter", "1 q1", "2 i2", "3 c3"}))
        ' The rebuilt tree applies its styles and numbering again, just as a fresh build does.
        Assert.That(Node(restored, 0, 1, 1, 1).Style.Name, [Is].EqualTo("RequiredQuestion"))
    End Sub

End Class
