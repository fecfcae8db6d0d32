Imports App.Survey.Tree

Public Class MainFormTests

    Private Function OpenExample() As SurveyTreeNode
        ' The study file is read from the folder the tests run from, and it is opened through the
        ' single shared window.
        Window().OpenStudy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "study.xml"))
        ' The tree is shared and static, so its first root node is the study that was opened last.
        Return CType(SurveyTreeNode.Tree.Nodes(0), SurveyTreeNode)
    End Function

    Private Function Texts(ByVal node As DevComponents.AdvTree.Node) As String()
        Return node.Nodes.Select(Function(child) child.Text).ToArray()
    End Function

    <Test>
    Public Sub Start_ShowsTheExampleStudyInTheTree()
        Dim root As SurveyTreeNode = OpenExample()

        Assert.That(Window().Text, [Is].EqualTo("Household survey"))
        Assert.That(root.Text, [Is].EqualTo("Household survey"))
        Assert.That(Texts(root.Nodes(0)), [Is].EqualTo({"Parameter", "Household"}))
        ' After the Parameter group, the items are numbered from 1 in model order.
        Assert.That(Texts(root.Nodes(0).Nodes(1).Nodes(1)), [Is].EqualTo({"Parameter", "1 Name", "2 Country of birth", "3 Thanks"}))
        ' An item nested inside another item is numbered as parent number, colon, own number.
        Assert.That(Texts(root.Nodes(0).Nodes(1).Nodes(2).Nodes(2)), [Is].EqualTo({"2:1 Cigarettes"}))
    End Sub

    <Test>
    Public Sub MoveNode_MovesInTreeAndModel_AndUndoBringsBothBack()
        Dim root As SurveyTreeNode = OpenExample()
        Dim identification As DevComponents.AdvTree.Node = root.Nodes(0).Nodes(1).Nodes(1)
        Dim thanks As SurveyTreeNode = CType(identification.Nodes(3), SurveyTreeNode)

        ' Moving a section onto one of its own items is refused.
        Assert.That(Window().MoveNode(CType(identification, SurveyTreeNode), CType(identification.Nodes(1), SurveyTreeNode)), [Is].False)
        ' Moving onto the Parameter group is refused, while moving onto a sibling item succeeds
        ' and places the moved item in front of that sibling.
        Assert.That(Window().MoveNode(thanks, CType(identification.Nodes(0), SurveyTreeNode)), [Is].False)
        Assert.That(Window().MoveNode(thanks, CType(identification.Nodes(1), SurveyTreeNode)), [Is].True)
        ' The tree renumbers after the move, and the section's items in the model are reordered to
        ' match.
        Assert.That(Texts(identification), [Is].EqualTo({"Parameter", "1 Thanks", "2 Name", "3 Country of birth"}))
        Assert.That(Names(SectionOf(BO.ContextClass.Study, 0).SectionItems), [Is].EqualTo({"Thanks", "Name", "Country of birth"}))

        Window().Undo()

        ' Undo restores the model order. The tree is then read afresh from the static tree rather
        ' than through root, since the tree is rebuilt.
        Assert.That(Names(SectionOf(BO.ContextClass.Study, 0).SectionItems), [Is].EqualTo({"Name", "Country of birth", "Thanks"}))
        ' The top node's Tag is the current study, so the rebuilt tree is bound to the restored
        ' model.
        Assert.That(SurveyTreeNode.Tree.Nodes(0).Tag, [Is].SameAs(BO.ContextClass.Study))
        Assert.That(Texts(SurveyTreeNode.Tree.Nodes(0).Nodes(0).Nodes(1).Nodes(1)), [Is].EqualTo({"Parameter", "1 Name", "2 Country of birth", "3 Thanks"}))
    End Sub

    <Test>
    Public Sub ImageResources_GivesABitmapForEachPicture()
        ' The resource type is found by name and its properties by static, non-public binding,
        ' since the test cannot name them directly.
        Dim resources As Type = GetType(MainForm).Assembly.GetType("ImageAssets.ImageResources")
        Dim pictures = resources.GetProperties(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Where(Function(p) p.PropertyType Is GetType(Drawing.Bitmap)).ToList()

        Assert.That(pictures.Count, [Is].EqualTo(15))
        ' Each property returns an actual bitmap when read; none returns Nothing.
        Assert.That(pictures.Select(Function(p) p.GetValue(Nothing)), [Is].All.InstanceOf(Of Drawing.Bitmap))
    End Sub

End Class
