Imports App.Survey.Tree
Imports StudyExport
Imports App.Reports
Imports DevComponents.AdvTree

''' <summary>
''' The program's window: the study tree, with moves by drag and drop, their undo, and the exports.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' WithEvents lets StudyTree_NodeDrop handle its drops; the tree fills whatever space the menu
    ''' leaves.
    ''' </summary>
    Private WithEvents StudyTree As New AdvTree With {.Dock = DockStyle.Fill}
    Private WithEvents SectionsOnlyItem As New ToolStripMenuItem("&Sections only", ImageAssets.ImageResources.ord) With {.CheckOnClick = True}
    ''' <summary>
    ''' Kept in the order of the option names in MainForm_Load; ExportXml passes their checked
    ''' states to the exporter by position.
    ''' </summary>
    Private ReadOnly XmlOptions As New List(Of ToolStripMenuItem)
    Private Root As SurveyTreeNode
    ''' <summary>
    ''' The root's state from just before the last accepted move; Nothing when there is nothing to
    ''' undo, so only one move can be undone.
    ''' </summary>
    Private Memento As TreeViewState.NodeSerializer

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim menu As New MenuStrip
        Dim exportMenu As New ToolStripMenuItem("E&xport")
        Dim xmlOptionsMenu As New ToolStripMenuItem("XML &options")
        For Each optionName As String In {"With variables", "If proxy", "Instructions", "Notes", "Go to", "Initial value", "Id, type, length, label", "Hidden legal values"}
            XmlOptions.Add(New ToolStripMenuItem(optionName) With {.CheckOnClick = True})
        Next
        xmlOptionsMenu.DropDownItems.AddRange(XmlOptions.ToArray())
        exportMenu.DropDownItems.AddRange({New ToolStripMenuItem("&XML...", ImageAssets.ImageResources.SaveAsText, AddressOf ExportXml), xmlOptionsMenu,
            New ToolStripMenuItem("&Report...", ImageAssets.ImageResources.Preview, Sub() ExportReport(False)),
            New ToolStripMenuItem("&Questions...", ImageAssets.ImageResources.isql, Sub() ExportReport(True))})
        menu.Items.AddRange({New ToolStripMenuItem("&Edit", Nothing, New ToolStripMenuItem("&Undo", ImageAssets.ImageResources.cantNext, Sub() Undo())),
            New ToolStripMenuItem("&View", Nothing, SectionsOnlyItem), exportMenu})
        ' The tree is added before the menu because docking lays out the later control first, so
        ' the menu takes the top edge and the tree fills the rest.
        Controls.Add(StudyTree)
        Controls.Add(menu)
        MainMenuStrip = menu
        ClientSize = New Size(480, 600)

        ' A node's memento stores its style by name and restores it through Tree.Styles, which
        ' throws for a name not added here.
        StudyTree.Styles.Add(New ElementStyle With {.Name = "Parameter", .TextColor = Color.DarkGreen})
        StudyTree.Styles.Add(New ElementStyle With {.Name = "VariableNode", .TextColor = Color.Black})
        StudyTree.Styles.Add(New ElementStyle With {.Name = "RequiredQuestion", .TextColor = Color.DarkRed})
        ' This must be set before any node is restored, since restoring a node reads its style
        ' from this tree.
        SurveyTreeNode.Tree = StudyTree
        StudyXmlExporter.InitializeHeaders()

        If My.Application.CommandLineArgs.Count > 0 Then OpenStudy(My.Application.CommandLineArgs(0))
    End Sub

    ''' <summary>
    ''' Reads the study file, gives every object its parent, and shows the study in the tree.
    ''' </summary>
    Public Sub OpenStudy(ByVal fileName As String)
        Dim study As BO.Study
        Using reader As New IO.StreamReader(fileName)
            study = CType(New Xml.Serialization.XmlSerializer(GetType(BO.Study)).Deserialize(reader), BO.Study)
        End Using
        ' XmlSerializer leaves out the read-only Parent, so the links are rebuilt before anything
        ' reads them.
        SetParents(study)
        ' The study becomes the open one before the tree is built, because the legal-value lookup
        ' reads ContextClass.Study.
        BO.ContextClass.Study = study
        Text = study.Name
        ShowRoot(New SurveyTreeNode(study))
    End Sub

    ''' <summary>
    ''' Works depth first, setting each child's parent before descending into it. For a set holding
    ''' one questionnaire with one section of two items, the order is set, questionnaire, section,
    ''' first item, second item.
    ''' </summary>
    Public Shared Sub SetParents(ByVal owner As BO.GenericObject)
        Dim children As New List(Of BO.GenericObject)(owner.Variables)
        children.AddRange(owner.SectionItems)
        If TypeOf owner Is BO.Study Then children.AddRange(CType(owner, BO.Study).QuestionnarieSets)
        If TypeOf owner Is BO.QuestionnaireSet Then children.AddRange(CType(owner, BO.QuestionnaireSet).Questionnaires)
        If TypeOf owner Is BO.Questionnaire Then children.AddRange(CType(owner, BO.Questionnaire).Sections)
        For Each child As BO.GenericObject In children
            child.SetParent(owner)
            SetParents(child)
        Next
    End Sub

    ''' <summary>
    ''' Builds the tree under the root, whole or down to the sections, and shows it.
    ''' </summary>
    Private Sub ShowRoot(ByVal node As SurveyTreeNode)
        Root = node
        StudyTree.Nodes.Clear()
        If SectionsOnlyItem.Checked Then Root.RefreshAppearance() Else Root.PopulateChildNodes()
        StudyTree.Nodes.Add(Root)
        StudyTree.ExpandAll()
    End Sub

    Private Sub SectionsOnlyItem_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SectionsOnlyItem.CheckedChanged
        If Root IsNot Nothing Then ShowRoot(Root)
    End Sub

    Private Sub StudyTree_NodeDrop(ByVal node As Node, ByVal target As Node) Handles StudyTree.NodeDrop
        MoveNode(CType(node, SurveyTreeNode), CType(target, SurveyTreeNode))
    End Sub

    ''' <summary>
    ''' Appends the node to a target that accepts it, or puts it before a target whose parent
    ''' accepts it. Refused in the sections outline, for a node without an object, and for a target
    ''' that lies in the node. The root's memento is kept first, for Undo.
    ''' </summary>
    Public Function MoveNode(ByVal node As SurveyTreeNode, ByVal target As SurveyTreeNode) As Boolean
        If SectionsOnlyItem.Checked OrElse node.GetGenericObject() Is Nothing OrElse node.IsDescendantOf(target) Then Return False

        Dim newParent As SurveyTreeNode = target
        Dim before As SurveyTreeNode = Nothing
        ' If the target takes the node, the node becomes its last child. If not, the node goes
        ' into the target's parent just before the target, provided that parent takes it and the
        ' target carries an object.
        If Not node.CanAcceptChild(target) Then
            newParent = target.FindParentNode()
            If newParent Is Nothing OrElse target.GetGenericObject() Is Nothing OrElse Not node.CanAcceptChild(newParent) Then Return False
            before = target
        End If

        ' The memento is taken only after every check passed, so a refused drop keeps the previous
        ' undo point, and it is taken before any node is touched.
        Memento = New TreeViewState.NodeSerializer(Root)
        Dim oldParent As SurveyTreeNode = node.FindParentNode()
        ' The node is removed before the index is read: with siblings A, B, C and A dropped before
        ' C, removal leaves B, C, C.Index is 1, and inserting there gives B, A, C.
        oldParent.Nodes.Remove(node)
        If before Is Nothing Then newParent.Nodes.Add(node) Else newParent.Nodes.Insert(before.Index, node)
        ' SyncToModel runs on the parent that lost the node and on the one that gained it; for a
        ' move within one parent, the same node is synced twice.
        oldParent.SyncToModel()
        newParent.SyncToModel()
        Return True
    End Function

    ''' <summary>
    ''' Brings back the tree and the study as they were before the last move.
    ''' </summary>
    Public Sub Undo()
        If Memento Is Nothing Then Return
        Dim restored As SurveyTreeNode = Root
        ' The memento is applied to the current Root node and then cleared, so a second Undo does
        ' nothing.
        Memento.SetNodeAtPath(restored)
        Memento = Nothing
        ' The study is taken from the restored root so that ContextClass.Study matches the tree
        ' again.
        BO.ContextClass.Study = CType(restored.GetGenericObject(), BO.Study)
        ShowRoot(restored)
    End Sub

    Private Sub ExportXml(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New SaveFileDialog With {.Filter = "XML|*.xml"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' o(i) is the check of the i-th option, so o(0) is With variables and o(7) is Hidden
            ' legal values, passed in that order.
            Dim o As Boolean() = XmlOptions.Select(Function(item) item.Checked).ToArray()
            ' The selected node's object sets the export's scope. With no selection, or an object
            ' of none of the four types such as the study, the whole open study is exported.
            Dim selected As Object = If(StudyTree.SelectedNode Is Nothing, Nothing, StudyTree.SelectedNode.Tag)
            Dim document As Xml.XmlDocument
            If TypeOf selected Is BO.QuestionnaireSet Then
                document = StudyXmlExporter.ExportQuestionnaireSet(selected, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7))
            ElseIf TypeOf selected Is BO.Questionnaire Then
                document = StudyXmlExporter.ExportQuestionnaire(selected, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7))
            ElseIf TypeOf selected Is BO.Section Then
                document = StudyXmlExporter.ExportSection(selected, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7))
            ElseIf TypeOf selected Is BO.SectionItem Then
                document = StudyXmlExporter.ExportSectionItem(selected, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7))
            Else
                document = StudyXmlExporter.ExportStudy(BO.ContextClass.Study, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7))
            End If
            document.Save(dialog.FileName)
        End Using
    End Sub

    Private Sub ExportReport(ByVal questions As Boolean)
        Using dialog As New SaveFileDialog
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            If questions Then
                Call New QuestionnaireExporter().GenerateExport(dialog.FileName)
            Else
                Call New QuestionnaireExporter().GenerateReport(dialog.FileName)
            End If
        End Using
    End Sub

End Class
