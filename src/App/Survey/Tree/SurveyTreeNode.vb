' Mirrors the survey object hierarchy (Study, QuestionnaireSet, Questionnaire, Section, section
' items and variables) as tree nodes, and writes edits made in the tree back into those objects.
' PopulateChildNodes builds a node's subtree from its object recursively. It gives section items
' running numbers and, when the object has variables, puts a Parameter group node first; that
' group node's object is Nothing. After nodes are moved, SyncToModel rewrites the object's child
' lists from the current node order, then repaints through UpdateSubtreeDisplay and UpdateDisplay.
' Style lookups all go through the shared Tree control, so it must be assigned before any node is
' built or redrawn.
Imports System.Runtime.Serialization
Imports BO

Namespace App.Survey.Tree
<Serializable()>
Partial Public Class SurveyTreeNode
    Inherits DevComponents.AdvTree.Node
    Implements ISerializable

    'To hold section item number; Use it to sort the section items
    Friend SectionNumber As String

    'MUST FOR USE ONCE IN A FORM; Declareted as public so that it is accessible from deserialization
    Public Shared Tree As DevComponents.AdvTree.AdvTree

    ''' <summary>
    ''' When False, SyncToModel still updates the objects but skips repainting the subtree.
    ''' </summary>
    Public Shared IsInitialized As Boolean = True

    ''' <summary>
    ''' The node carries the object in its Tag; the Parameter group node is made with Nothing.
    ''' </summary>
    Public Sub New(ByVal obj As GenericObject)
        Me.Tag = obj
    End Sub

    Public Function GetGenericObject() As GenericObject
        Return CType(Me.Tag, GenericObject)
    End Function

    Public Sub SetGenericObject(ByVal value As GenericObject)
        Me.Tag = value
    End Sub

    ''' <summary>
    ''' Reads the runtime type of the Tag, so it must not be called on the Parameter group node,
    ''' whose Tag is Nothing; callers check GetGenericObject first.
    ''' </summary>
    Public Function GetObjectType() As System.Type
        Return Me.Tag.GetType()
    End Function

    Public Function FindParentNode() As SurveyTreeNode
        Return CType(Me.Parent, SurveyTreeNode)
    End Function

    Public Function GetPreviousNode() As SurveyTreeNode
        Return CType(Me.PrevNode, SurveyTreeNode)
    End Function

    Public Function GetNextNode() As SurveyTreeNode
        Return CType(Me.NextNode, SurveyTreeNode)
    End Function

    ' for multiple item selection
    Public Function GetIndexPath() As List(Of Integer)

        ' Collects each node's Index from this node upward, inserting at the front so the result
        ' reads from the root down; the root itself adds nothing. Example: the first child of the
        ' root's second child yields {1, 0}.
        Dim ilist As New List(Of Integer)

        Dim node As SurveyTreeNode = Me
        While node.Parent IsNot Nothing
            ilist.Insert(0, node.Index)
            node = CType(node.Parent, SurveyTreeNode)
        End While
        Return ilist

    End Function

    ''' <summary>
    ''' Checks whether this node may be placed under candidateParent, judged by the type of this
    ''' node's object.
    ''' </summary>
    Public Function CanAcceptChild(ByVal candidateParent As SurveyTreeNode) As Boolean

        If candidateParent Is Nothing Then
            Debug.Print("Nothing to check")
        ElseIf candidateParent.GetGenericObject() Is Nothing Then
            Debug.Print("No Tag")
        Else
            Debug.Print("Checking for " + candidateParent.GetGenericObject().ToString)
        End If

        ' This branch comes before the Nothing check below so that questions and variables can
        ' still land on the Parameter group node; every other type is refused there.
        If GetObjectType().Equals(GetType(Question)) OrElse GetObjectType().Equals(GetType(Variable)) Then
            ' A Nothing object on candidateParent means the Parameter group node, so questions and
            ' variables may also be dropped into a variables list.
            Return candidateParent.GetGenericObject() Is Nothing OrElse candidateParent.GetGenericObject().HasSectionItems

        ElseIf candidateParent.GetGenericObject() Is Nothing Then
            Return False

        ElseIf GetObjectType().Equals(GetType(CheckPoint)) Then
            Return candidateParent.GetGenericObject().HasSectionItems

        ElseIf GetObjectType().Equals(GetType(Information)) Then
            Return candidateParent.GetGenericObject().HasSectionItems

        ElseIf GetObjectType().Equals(GetType(Section)) Then
            ' Structural nodes fit only one level up: a Section under a Questionnaire, a
            ' Questionnaire under a QuestionnaireSet, and a QuestionnaireSet under a Study; any
            ' other type falls through to False.
            Return candidateParent.GetObjectType().Equals(GetType(Questionnaire))

        ElseIf GetObjectType().Equals(GetType(Questionnaire)) Then
            Return candidateParent.GetObjectType().Equals(GetType(QuestionnaireSet))

        ElseIf GetObjectType().Equals(GetType(QuestionnaireSet)) Then
            Return candidateParent.GetObjectType().Equals(GetType(Study))

        Else
            Return False
        End If

    End Function

    Public Function IsDescendantOf(ByVal node As SurveyTreeNode) As Boolean

        ' Walks up from node and returns True when node is this node itself or lies anywhere
        ' beneath it; the walk stops once node's Level drops below this node's Level, since a node
        ' that high can no longer equal this one.
        While node IsNot Nothing AndAlso Not Me.Equals(node) AndAlso node.Level >= Level
            node = node.FindParentNode()
        End While

        Return Me.Equals(node)

    End Function

    Public Sub PopulateChildNodes()

        ' Rebuilds from scratch, so any existing children and their expanded state are discarded.
        Nodes.Clear()

        ' BaseType must equal SectionItem exactly, so only types deriving directly from
        ' SectionItem get their Number set; it is set before Text is taken from ToString.
        If GetObjectType().BaseType.Equals(GetType(SectionItem)) Then
            CType(GetGenericObject(), SectionItem).Number = SectionNumber
        End If
        Text = GetGenericObject().ToString()

        Dim cnt As Integer = 0
        Dim childNode As SurveyTreeNode

        ' The Parameter group node is added before any other child, so whenever the object has
        ' variables it is Nodes(0); SyncToModel depends on that position.
        If GetGenericObject().HasVariables Then
            childNode = New SurveyTreeNode(Nothing)
            childNode.Text = "Parameter"
            childNode.Style = Tree.Styles("Parameter")
            childNode.ImageKey = "Parameter"

            For Each var As Variable In GetGenericObject().Variables
                Dim chld As New SurveyTreeNode(var)
                chld.Text = var.ToString
                chld.Style = Tree.Styles("VariableNode")
                chld.ImageKey = "Variable"
                childNode.Nodes.Add(chld)
            Next

            ' Variables are shown in sorted order rather than in the order of the Variables list.
            childNode.Nodes.Sort()
            Me.Nodes.Add(childNode)
        End If

        If GetObjectType().Equals(GetType(Study)) Then

            Me.ImageKey = "Study"

            For Each questionnaireSet As QuestionnaireSet In CType(GetGenericObject(), Study).QuestionnarieSets

                childNode = New SurveyTreeNode(questionnaireSet)
                childNode.PopulateChildNodes()
                Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())

            Next

        ElseIf GetObjectType().Equals(GetType(QuestionnaireSet)) Then

            Me.ImageKey = "QuestionnaireSet"

            For Each questionnaire As Questionnaire In CType(GetGenericObject(), QuestionnaireSet).Questionnaires

                childNode = New SurveyTreeNode(questionnaire)
                childNode.PopulateChildNodes()
                Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())

            Next

        ElseIf GetObjectType().Equals(GetType(Questionnaire)) Then

            If CType(GetGenericObject(), Questionnaire).MultipleInstances Then
                Me.ImageKey = "RepeatingICF"
            Else
                Me.ImageKey = "SingleICF"
            End If

            For Each Section As Section In CType(GetGenericObject(), Questionnaire).Sections

                childNode = New SurveyTreeNode(Section)
                childNode.PopulateChildNodes()
                Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())

            Next

        ElseIf GetObjectType().Equals(GetType(Section)) Then

            Me.ImageKey = "Section"

            For Each SectionItem As SectionItem In CType(GetGenericObject(), Section).SectionItems

                ' Numbering starts at 1 and counts only section items, so the Parameter group node
                ' does not shift it; for example, the third item gets "3".
                cnt += 1
                childNode = New SurveyTreeNode(SectionItem)
                childNode.SectionNumber = cnt.ToString
                childNode.PopulateChildNodes()

                Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())

            Next

        ElseIf GetObjectType().Equals(GetType(CheckPoint)) Then

            Me.ImageKey = "CheckPoint"

            For Each SectionItem As SectionItem In CType(GetGenericObject(), CheckPoint).SectionItems

                cnt += 1
                childNode = New SurveyTreeNode(SectionItem)
                ' Items inside a checkpoint take the checkpoint's own number as a prefix: in
                ' checkpoint "4", the second item becomes "4:2".
                childNode.SectionNumber = String.Format("{0}:{1}", SectionNumber, cnt)
                childNode.PopulateChildNodes()

                Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())
            Next

        ElseIf GetObjectType().Equals(GetType(Question)) Then

            Me.ImageKey = "Question"
            If CType(GetGenericObject(), Question).Required Then
                Me.Style = Tree.Styles("RequiredQuestion")
            End If

        ElseIf GetObjectType().Equals(GetType(Information)) Then
            Me.ImageKey = "Information"
        End If
    End Sub

    ''' <summary>
    ''' Works like PopulateChildNodes but stops at sections. A section item node is emptied and its
    ''' text is left unchanged. A Section node is emptied and only given its image, so no section
    ''' items or Parameter group nodes are created.
    ''' </summary>
    Public Sub RefreshAppearance()

        Nodes.Clear()

        If GetObjectType().BaseType.Equals(GetType(SectionItem)) Then
            Return
        End If
        Text = GetGenericObject().ToString()

        Dim childNode As SurveyTreeNode

        If GetObjectType().Equals(GetType(Study)) Then

            Me.ImageKey = "Study"

            For Each questionnaireSet As QuestionnaireSet In CType(GetGenericObject(), Study).QuestionnarieSets

                childNode = New SurveyTreeNode(questionnaireSet)
                childNode.RefreshAppearance()
                Me.Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())

            Next

        ElseIf GetObjectType().Equals(GetType(QuestionnaireSet)) Then

            Me.ImageKey = "QuestionnaireSet"

            For Each questionnaire As Questionnaire In CType(GetGenericObject(), QuestionnaireSet).Questionnaires
                childNode = New SurveyTreeNode(questionnaire)
                childNode.RefreshAppearance()
                Me.Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())
            Next

        ElseIf GetObjectType().Equals(GetType(Questionnaire)) Then

            If CType(GetGenericObject(), Questionnaire).MultipleInstances Then
                Me.ImageKey = "RepeatingICF"
            Else
                Me.ImageKey = "SingleICF"
            End If

            For Each Section As Section In CType(GetGenericObject(), Questionnaire).Sections
                childNode = New SurveyTreeNode(Section)
                childNode.RefreshAppearance()
                Me.Nodes.Add(childNode)
                childNode.GetGenericObject().SetParent(GetGenericObject())
            Next

        ElseIf GetObjectType().Equals(GetType(Section)) Then

            Me.ImageKey = "Section"

        End If
    End Sub

    ''' <summary>
    ''' Writes the node order back into the model; call it after children were moved so the object's
    ''' lists match what the tree shows.
    ''' </summary>
    Public Sub SyncToModel()

        ' The Parameter group node has no object of its own, so its owner is synced instead.
        If GetGenericObject() Is Nothing Then
            FindParentNode().SyncToModel()
            Return
        End If

        ' With no children, the object's section items are emptied, so moving the last item out
        ' also leaves the model list empty.
        If Nodes.Count = 0 Then
            UpdateDisplay()
            If GetGenericObject().HasSectionItems Then
                GetGenericObject().SectionItems.Clear()
            End If
            Return
        End If

        ' Treats Nodes(0) as the Parameter group node whenever the object has variables; the
        ' Variables list is rebuilt from its children after sorting them.
        If GetGenericObject().HasVariables Then
            GetGenericObject().Variables.Clear()

            Nodes(0).Nodes.Sort() ' need to sort it before append it  

            For Each var As SurveyTreeNode In Nodes(0).Nodes

                If var.GetObjectType().Equals(GetType(Variable)) Then
                    GetGenericObject().Variables.Add(CType(var.GetGenericObject(), Variable))

                ElseIf var.GetObjectType().Equals(GetType(Question)) Then
                    ' A Question dropped into the Parameter group is replaced by a new Variable
                    ' built from it, and the new Variable's scope is set from this owner's type.
                    var.SetGenericObject(New Variable(CType(var.GetGenericObject(), Question)))
                    var.UpdateDisplay()
                    CType(var.GetGenericObject(), Variable).SetVariableScope(GetObjectType())
                    GetGenericObject().Variables.Add(CType(var.GetGenericObject(), Variable))
                End If

                var.GetGenericObject().SetParent(GetGenericObject())

            Next

        End If

        If GetGenericObject().HasSectionItems Then

            GetGenericObject().SectionItems.Clear()

            ' Skips the Parameter group node at index 0 when there is one. Each SectionItem child
            ' is re-added in node order; a Variable child is added as the Question from
            ' ToQuestion, while the node's Tag stays the Variable.
            Dim StartIndex As Integer = If(GetGenericObject().HasVariables, 1, 0)

            Dim EndIndex As Integer
            EndIndex = Nodes.Count - 1

            For Index As Integer = StartIndex To EndIndex

                If Nodes(Index).Tag.GetType.BaseType.Equals(GetType(SectionItem)) Then
                    GetGenericObject().SectionItems.Add(CType(Nodes(Index).Tag, SectionItem))
                    CType(Nodes(Index).Tag, SectionItem).SetParent(GetGenericObject())
                ElseIf Nodes(Index).Tag.GetType.Equals(GetType(Variable)) Then
                    GetGenericObject().SectionItems.Add(CType(Nodes(Index).Tag, Variable).ToQuestion)
                    CType(Nodes(Index).Tag, Variable).SetParent(GetGenericObject())
                End If

            Next

        ElseIf GetObjectType().Equals(GetType(Questionnaire)) Then

            CType(GetGenericObject(), Questionnaire).Sections.Clear()

            Dim EndIndex As Integer = Nodes.Count - 1
            ' Starts at 1, leaving Nodes(0) out of the Sections list; the QuestionnaireSet branch
            ' below does the same.
            For NodeIndex As Integer = 1 To EndIndex
                CType(GetGenericObject(), Questionnaire).Sections.Add(CType(Nodes(NodeIndex).Tag, Section))
                CType(Nodes(NodeIndex).Tag, Section).SetParent(GetGenericObject())
            Next

        ElseIf GetObjectType().Equals(GetType(QuestionnaireSet)) Then

            CType(GetGenericObject(), QuestionnaireSet).Questionnaires.Clear()

            Dim EndIndex As Integer = Nodes.Count - 1
            For j As Integer = 1 To EndIndex
                CType(GetGenericObject(), QuestionnaireSet).Questionnaires.Add(CType(Nodes(j).Tag, Questionnaire))
                CType(Nodes(j).Tag, Questionnaire).SetParent(GetGenericObject())
            Next

        ElseIf GetObjectType().Equals(GetType(Study)) Then

            CType(GetGenericObject(), Study).QuestionnarieSets.Clear()

            Dim EndIndex As Integer = Nodes.Count - 1
            ' Unlike the two branches above, a Study takes every child from index 0.
            For i As Integer = 0 To EndIndex
                CType(GetGenericObject(), Study).QuestionnarieSets.Add(CType(Nodes(i).Tag, QuestionnaireSet))
                CType(Nodes(i).Tag, QuestionnaireSet).SetParent(GetGenericObject())
            Next

        End If

        ' Repaints this node and all its descendants so that numbers and text follow the new
        ' order.
        If IsInitialized Then
            UpdateSubtreeDisplay()
        End If

    End Sub

    ''' <summary>
    ''' Recomputes the text, number, style and image of one node from its object, without touching
    ''' its children.
    ''' </summary>
    Public Sub UpdateDisplay()

        If GetGenericObject() Is Nothing Then
            Text = "Parameter"
            Me.ImageKey = "Parameter"
            Return
        End If

        If GetObjectType().BaseType.Equals(GetType(SectionItem)) Then

            ' Nested items take the parent item's number plus a 1-based position, for example
            ' "2:1" for the first child of item "2". Top-level items use Index as it stands, so
            ' with the Parameter group node at index 0 the first item is numbered "1".
            If FindParentNode().GetObjectType().BaseType.Equals(GetType(SectionItem)) Then
                Me.SectionNumber = FindParentNode().SectionNumber + ":" + (Index + 1).ToString()
            Else
                Me.SectionNumber = Index.ToString()
            End If

            CType(GetGenericObject(), SectionItem).Number = SectionNumber
            Text = GetGenericObject().ToString()
        Else
            Text = GetGenericObject().ToString()
        End If

        ' Every node first gets the VariableNode style; only a required Question is switched to
        ' RequiredQuestion below.
        Me.Style = Tree.Styles("VariableNode")

        If GetObjectType().Equals(GetType(Study)) Then
            Me.ImageKey = "Study"

        ElseIf GetObjectType().Equals(GetType(QuestionnaireSet)) Then
            Me.ImageKey = "QuestionnaireSet"

        ElseIf GetObjectType().Equals(GetType(Questionnaire)) Then
            If CType(GetGenericObject(), Questionnaire).MultipleInstances Then
                Me.ImageKey = "RepeatingICF"
            Else
                Me.ImageKey = "SingleICF"
            End If

        ElseIf GetObjectType().Equals(GetType(Section)) Then
            Me.ImageKey = "Section"

        ElseIf GetObjectType().Equals(GetType(CheckPoint)) Then
            Me.ImageKey = "CheckPoint"

        ElseIf GetObjectType().Equals(GetType(Question)) Then
            Me.ImageKey = "Question"
            If CType(GetGenericObject(), Question).Required Then
                Me.Style = Tree.Styles("RequiredQuestion")
            Else
                Me.Style = Tree.Styles("VariableNode")
            End If

        ElseIf GetObjectType().Equals(GetType(Information)) Then
            Me.ImageKey = "Information"

        ElseIf GetObjectType().Equals(GetType(Variable)) Then
            Me.ImageKey = "Variable"
        End If

    End Sub

    ''' <summary>
    ''' Depth-first: each parent is redrawn before its children, so a nested item reads its parent's
    ''' freshly computed SectionNumber.
    ''' </summary>
    Private Sub UpdateSubtreeDisplay()

        UpdateDisplay()

        For Each child As SurveyTreeNode In Nodes
            child.UpdateSubtreeDisplay()
        Next

    End Sub

End Class
End Namespace
