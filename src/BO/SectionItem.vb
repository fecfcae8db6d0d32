Imports System.Xml.Serialization

Namespace BO
''' <summary>
''' The direct base of the three kinds of item that a section holds.
''' </summary>
<Serializable(), XmlInclude(GetType(Question)), XmlInclude(GetType(Information)), XmlInclude(GetType(CheckPoint))>
Public Class SectionItem
    Inherits GenericObject

    Public Property Number As String
    Public Property MainText As String

    Public Overrides Function ToString() As String
        Return Number & " " & Name
    End Function
End Class
End Namespace
