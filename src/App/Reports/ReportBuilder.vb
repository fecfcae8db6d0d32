Imports System.IO

Namespace App.Reports
''' <summary>
''' The legal-value tables too large to list inline, each under the unique name that the exporter
''' registers for it, in the order registered.
''' </summary>
Public Class ReportBuilder

    Private ReadOnly tables As New List(Of BO.LegalValuesTable)
    Private ReadOnly names As New List(Of String)

    Public Sub New(ByVal language As String)
    End Sub

    ''' <summary>
    ''' The name registered for the table, Nothing when it has none.
    ''' </summary>
    Public Function GetTableName(ByVal table As BO.LegalValuesTable) As String
        Dim index As Integer = tables.IndexOf(table)
        Return If(index < 0, Nothing, names(index))
    End Function

    ''' <summary>
    ''' True when a table is already registered under the name.
    ''' </summary>
    Public Function HasName(ByVal name As String) As Boolean
        Return names.Contains(name)
    End Function

    Public Sub AddTable(ByVal table As BO.LegalValuesTable, ByVal name As String)
        tables.Add(table)
        names.Add(name)
    End Sub

    Public Function TableCount() As Integer
        Return tables.Count
    End Function

    ''' <summary>
    ''' The registered names, a line each.
    ''' </summary>
    Public Function ListNames() As String
        Return String.Concat(names.Select(Function(name) name & Environment.NewLine))
    End Function

    ''' <summary>
    ''' Writes each registered table's values, text and value a line each, to a file of its
    ''' registered name in the export folder.
    ''' </summary>
    Public Sub WriteTables(ByVal exportDir As String, ByVal installDir As String)
        For index As Integer = 0 To tables.Count - 1
            File.WriteAllLines(Path.Combine(exportDir, names(index)),
                               tables(index).LegalValues.Select(Function(item) item.Text & vbTab & item.Value.ToString()))
        Next
    End Sub

End Class
End Namespace
