' Stand-in for the program's hidden-string store. It decodes nothing: each number gives a neutral
' token, "_" and the number, which is a valid XML name and holds no format braces, no date-format
' letters and no upper-case letters.
Namespace ResourceLookup
Public Class Strings
    Public Shared Function nLA(ByVal number As Integer) As String
        Return "_" & number.ToString()
    End Function
End Class
End Namespace
