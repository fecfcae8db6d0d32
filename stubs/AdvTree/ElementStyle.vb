' Stands in for the commercial tree control's node styles: a named style that colours a node's
' text, and the tree's styles looked up by name.
Imports System.Collections.ObjectModel

Namespace DevComponents.AdvTree
Public Class ElementStyle
    Public Property Name As String
    Public Property TextColor As Color
End Class

Public Class ElementStyleCollection
    Inherits KeyedCollection(Of String, ElementStyle)

    Protected Overrides Function GetKeyForItem(ByVal item As ElementStyle) As String
        Return item.Name
    End Function
End Class
End Namespace
