' Snapshots a SurveyTreeNode and its subtree into an in-memory binary stream, along with its index
' path, so it can be restored later. LoadNode deserializes the stream once and caches the result.
' SetNodeAtPath puts that cached instance back into a tree at the recorded path, then walks the
' tree breadth-first to resync it.
Imports System.Runtime.Serialization.Formatters.Binary
Imports App.Survey.Tree

Namespace TreeViewState
Public Class NodeSerializer
    Private path As List(Of Integer)

    Public Function GetIndexPath() As List(Of Integer)
        Return path
    End Function

    Private Shared formatter As New BinaryFormatter

    ''' <summary>
    ''' Keeps the node's place in the tree and the node itself, with its children and view state.
    ''' </summary>
    Public Sub New(ByVal node As SurveyTreeNode)
        path = node.GetIndexPath()
        stream = New IO.MemoryStream()
        BO.ContextClass.TrailSerialization = True
        ' BO.ContextClass.TrailSerialization is true only while Serialize runs.
        formatter.Serialize(stream, node)
        BO.ContextClass.TrailSerialization = False
    End Sub

#Region "Implementazione Memento"
    Private stream As IO.MemoryStream
    Public Function LoadNode() As SurveyTreeNode
        ' Caching matters because SetNodeAtPath calls LoadNode several times and must get the same
        ' node it inserted. An empty stream returns Nothing.
        If _node Is Nothing AndAlso stream.Length > 0 Then
            stream.Seek(0, IO.SeekOrigin.Begin)
            BO.ContextClass.TrailSerialization = True
            _node = CType(formatter.Deserialize(stream), SurveyTreeNode)
            BO.ContextClass.TrailSerialization = False
        End If

        Return _node
    End Function

    Private _node As SurveyTreeNode
    Private _tag As String
    Private _isLoaded As Boolean

    Public Function GetIsLoaded() As Boolean
        Return _isLoaded
    End Function

    Public Sub SetIsLoaded(value As Boolean)
        _isLoaded = value
    End Sub

    Public Function GetTag() As String
        Return _tag
    End Function

    Public Sub SetTag(value As String)
        _tag = value
    End Sub

    ''' <summary>
    ''' Each path index picks a child starting from cur. For example, path [2,0] sets
    ''' cur.Nodes(2).Nodes(0). An empty path replaces cur itself, which is why cur is ByRef.
    ''' </summary>
    Public Sub SetNodeAtPath(ByRef cur As SurveyTreeNode)
        Dim iNode As Integer

        If Me.path.Count() = 0 Then
            cur = Me.LoadNode()
        ElseIf Me.path.Count() = 1 Then
            cur.Nodes(Me.path(0)) = Me.LoadNode()
        Else
            Dim n As SurveyTreeNode = cur
            For iNode = 0 To path.Count() - 2

                n = DirectCast(n.Nodes(Me.path(iNode)), SurveyTreeNode)
            Next
            n.Nodes(path(path.Count() - 1)) = Me.LoadNode()
        End If

        Dim first As SurveyTreeNode
        ' The walk starts at the restored node's parent, or at the node itself if it has none, so
        ' that siblings are visited as well.
        If Me.LoadNode().Parent IsNot Nothing Then
            first = CType(Me.LoadNode().Parent, SurveyTreeNode)
        Else
            first = Me.LoadNode()
        End If

        Dim q As New Queue(Of SurveyTreeNode)()
        q.Enqueue(first)
        While q.Count() > 0
            ' IsInitialized is false only around SyncToModel.
            SurveyTreeNode.IsInitialized = False
            If q.Peek().FindParentNode() IsNot Nothing Then
                q.Peek().FindParentNode().SyncToModel()
            End If
            SurveyTreeNode.IsInitialized = True
            q.Peek().ImageKey = q.Peek().ImageKey

            For Each elem As SurveyTreeNode In q.Peek().Nodes

                q.Enqueue(elem)

            Next
            ' Dequeue comes after the children are enqueued, so Peek refers to the current node
            ' throughout each pass.
            q.Dequeue()
        End While
    End Sub
#End Region

End Class
End Namespace
