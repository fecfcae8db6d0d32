Imports System.Runtime.Serialization
Imports BO

Namespace App.Survey.Tree
Partial Public Class SurveyTreeNode

    ''' <summary>
    ''' Reads back what GetObjectData wrote: with TrailSerialization set, the object, the children
    ''' and the view state; otherwise the object alone.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Me.Tag = info.GetValue("BO", GetType(GenericObject))

        If ContextClass.TrailSerialization Then

            For i As Integer = 0 To info.GetInt32("CHILD#")
                Me.Nodes.Add(CType(info.GetValue("CHILD-" + i.ToString, GetType(SurveyTreeNode)), SurveyTreeNode))
            Next

            Me.Expanded = info.GetBoolean("Expanded")
            Me.Text = info.GetString("Text")
            If info.GetString("Style") <> "" Then Me.Style = Tree.Styles(info.GetString("Style"))
            Me.ImageKey = info.GetString("Image")
            Me.SectionNumber = info.GetString("Number")

        End If

    End Sub

    ''' <summary>
    ''' Writes the full node, with children and view state, only when TrailSerialization is set;
    ''' otherwise only the business object is stored.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        ' Info name refered should be same at the reterival time.
        If ContextClass.TrailSerialization Then

            ' Turned off while the node is written and turned back on at the end.
            ContextClass.RecursiveSerialization = False

            info.AddValue("BO", Me.GetGenericObject())
            ' Stores the last child index, not the count; it is -1 when there are no children.
            info.AddValue("CHILD#", Me.Nodes.Count - 1)

            For i As Integer = 0 To Me.Nodes.Count - 1

                info.AddValue("CHILD-" + i.ToString, Me.Nodes(i))

            Next

            info.AddValue("Expanded", Me.Expanded)
            info.AddValue("Text", Me.Text)

            If Me.Style IsNot Nothing Then
                info.AddValue("Style", Me.Style.Name)
            Else
                ' An empty name stands for no style.
                info.AddValue("Style", "")
            End If

            info.AddValue("Image", Me.ImageKey)
            info.AddValue("Number", Me.SectionNumber)

            ' this is to recover from the property change event we have been getting 
            ContextClass.RecursiveSerialization = True

        Else
            info.AddValue("BO", Me.GetGenericObject())
        End If

    End Sub

End Class
End Namespace
