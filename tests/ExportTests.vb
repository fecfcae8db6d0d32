Imports App.Reports
Imports ResourceLookup
Imports StudyExport

Public Class ExportTests

    ''' <summary>
    ''' Each test gets its own empty folder under the system temp path, made in MakeFolder; the
    ''' tests write their reports and exports here.
    ''' </summary>
    Private folder As String

    <SetUp>
    Public Sub MakeFolder()
        ' GetRandomFileName gives a fresh name for each test, so no test reads files that another
        ' test left behind.
        folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
    End Sub

    <TearDown>
    Public Sub RemoveFolders()
        ' The exporters' files are found under a second path, which is the folder name with a
        ' lookup string appended, so teardown clears both. A path that was never created is
        ' skipped, and deletion is recursive so that nested output goes too.
        For Each made As String In {folder, folder & Strings.nLA(3074)}
            If Directory.Exists(made) Then Directory.Delete(made, True)
        Next
    End Sub

    ''' <summary>
    ''' The one file, written anywhere below the export's folders, whose name ends so.
    ''' </summary>
    Private Function Written(ByVal ending As String) As String
        ' Single throws when no file or more than one file matches, so each caller also asserts
        ' that exactly one such file was written, at any depth.
        Return Directory.GetFiles(folder & Strings.nLA(3074), "*" & ending, SearchOption.AllDirectories).Single()
    End Function

    Private Function Occurrences(ByVal text As String, ByVal token As String) As Integer
        ' Counts matches from how much the text shrinks when every match is removed. For text
        ' "abab" and token "ab" this gives (4 - 0) \ 2 = 2. A token that occurs nowhere gives 0.
        Return (text.Length - text.Replace(token, "").Length) \ token.Length
    End Function

    Private Function Headings(ByVal document As Xml.XmlDocument, ByVal text As String) As Integer
        ' Counts the elements anywhere in the document that have a direct text node exactly equal
        ' to text. Text that only sits deeper inside an element does not count for that element.
        Return document.SelectNodes(String.Format("//*[text()='{0}']", text)).Count
    End Function

    Private Function Export(ByVal study As BO.Study, ByVal vars As Boolean, ByVal legalValues As Boolean) As Xml.XmlDocument
        ' Only the variables flag (second argument) and the legal-values flag (last argument) vary
        ' between tests. The six flags between them are always False.
        Return StudyXmlExporter.ExportStudy(study, vars, False, False, False, False, False, False, legalValues)
    End Function

    <Test>
    Public Sub GenerateReport_GivesOneRowForAVariableThatTwoQuestionsUse()
        Dim study As BO.Study = NewStudy()
        ' A second question named q1, in section B, gives the variable Q1 two users. The expected
        ' count of 6 shows it yields only one row.
        SectionOf(study, 1).SectionItems.Add(NewQuestion("q1"))
        ' Sets the table name on section A, which owns the variable AV checked below.
        SectionOf(study, 0).DataTableName = "TA"
        ' Opened again so that the added question gets its parent set before the report runs.
        Open(study)
        Dim exporter As New QuestionnaireExporter()

        exporter.GenerateReport(Path.Combine(folder, "report.txt"))

        ' SV, QV, AV, Q1 (twice), Q31, Q4
        Assert.That(Occurrences(File.ReadAllText(Written(Strings.nLA(9148))), Strings.nLA(3892)), [Is].EqualTo(6))
        ' A section's variable takes the section's table, its scope's level.
        Dim rows As New Dictionary(Of String, ReportRow)
        ' CheckVariable is a non-public instance method, so it is invoked by reflection. It fills
        ' the passed empty dictionary, which is keyed by variable name, from section A's
        ' variables.
        GetType(QuestionnaireExporter).GetMethod("CheckVariable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(exporter, {SectionOf(study, 0).Variables, rows})
        Assert.That(rows("AV").DataTableNames, [Is].EqualTo(Strings.nLA(3320) & "TA"))
    End Sub

    <Test>
    Public Sub GenerateReport_RegistersEachLargeTableOnceUnderAUniqueNameAndWritesItsValues()
        Dim study As BO.Study = NewStudy()
        Dim longName As String = "abcdefghijklmnopqrstuvwxyz0123456789"
        ' The first two tables share their first 31 characters, so cutting each name to 31
        ' characters makes them collide. Both have 16 values, while "small" has 15.
        study.LegalValuesTables.AddRange({NewTable(longName, 16), NewTable(longName.Substring(0, 31) & "other", 16), NewTable("small", 15)})
        ' Item 0 of section B is q4, so q4 and q5 both use the long table, and that table should
        ' still be registered only once.
        CType(SectionOf(study, 1).SectionItems(0), BO.Question).LegalValueTable = longName
        SectionOf(study, 1).SectionItems.AddRange({NewQuestion("q5", "", longName), NewQuestion("q6", "", longName.Substring(0, 31) & "other"), NewQuestion("q7", "", "small")})
        Open(study)
        Dim report As String = Path.Combine(folder, "report.txt")

        Call New QuestionnaireExporter().GenerateReport(report)

        Dim lines As String() = File.ReadAllLines(report)
        Assert.That(lines(3), [Is].EqualTo("3"))
        ' The first name is cut to 31 characters: "abcdefghijklmnopqrstuvwxyz01234". The colliding
        ' name is cut to 30 characters and given "1": "abcdefghijklmnopqrstuvwxyz01231".
        Assert.That(lines.Skip(4).Take(2), [Is].EqualTo({longName.Substring(0, 31), longName.Substring(0, 30) & "1"}))
        ' Each values file holds one line per value in the form Text, tab, Value, so the last line
        ' of a 16-value table is "value16", tab, "16".
        Assert.That(File.ReadAllLines(Written(longName.Substring(0, 30) & "1")).Last(), [Is].EqualTo("value16" & vbTab & "16"))
        ' Sixteen lines for sixteen values, so no line precedes them.
        Assert.That(File.ReadAllLines(Written(longName.Substring(0, 31))).Length, [Is].EqualTo(16))
    End Sub

    <Test>
    Public Sub GenerateExport_GivesARowForEachQuestion()
        Dim study As BO.Study = NewStudy()
        ' Adds a second question named q1, with a screen template taken from the lookup and no
        ' table. It still gets its own row.
        SectionOf(study, 1).SectionItems.Add(NewQuestion("q1", Strings.nLA(3300)))
        Open(study)

        Call New QuestionnaireExporter().GenerateExport(Path.Combine(folder, "questions.txt"))

        ' q1, q31, q4 and the second q1, a choice question with no table; variables are not exported
        Assert.That(Occurrences(File.ReadAllText(Written(Strings.nLA(9148))), Strings.nLA(5502)), [Is].EqualTo(4))
    End Sub

    <Test>
    Public Sub ExportStudy_ListsTheVariablesOfEachLevelOnlyWhenAsked()
        Dim study As BO.Study = NewStudy()

        ' Each of the three levels that carry a variable (set, questionnaire and section A) gives
        ' one heading. When the flag is False, no level does.
        Assert.That(Headings(Export(study, True, False), Strings.nLA(12012)), [Is].EqualTo(3))
        Assert.That(Headings(Export(study, False, False), Strings.nLA(12012)), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ExportStudy_AppendsEachSelectTableOnceSortedWithHiddenValuesOnlyWhenAsked()
        Dim study As BO.Study = NewStudy()
        Dim tableB As BO.LegalValuesTable = NewTable("B", 2)
        tableB.LegalValues.Add(New BO.LegalValueItem With {.Text = "hidden", .Value = 9, .ShortName = "h", .Hidden = True})
        ' The tables are added unsorted, and C is never used by a question, so the sort and the
        ' skipping of unused tables can both be seen.
        study.LegalValuesTables.AddRange({tableB, NewTable("A", 2), NewTable("C", 2)})
        Dim q1 As BO.Question = CType(SectionOf(study, 0).SectionItems(0), BO.Question)
        Dim q31 As BO.Question = CType(SectionOf(study, 0).SectionItems(2).SectionItems(0), BO.Question)
        Dim q4 As BO.Question = CType(SectionOf(study, 1).SectionItems(0), BO.Question)
        q1.ScreenTemplate = Strings.nLA(12314)
        q1.LegalValueTable = "B"
        q31.ScreenTemplate = Strings.nLA(12314)
        q31.LegalValueTable = "A"
        q4.ScreenTemplate = Strings.nLA(12314)
        ' q1 and q4 both use B, yet B must appear only once in the appendix.
        q4.LegalValueTable = "B"

        Dim document As Xml.XmlDocument = Export(study, False, False)
        ' Takes the last child of the element at this fixed three-level path and collects every
        ' heading element anywhere inside it.
        Dim appendix As Xml.XmlNodeList = document.SelectNodes(String.Format("/{0}/{1}/{2}/*[last()]//{3}",
            Strings.nLA(10702), Strings.nLA(10728), Strings.nLA(10764), Strings.nLA(12132)))

        Assert.That(appendix.Cast(Of Xml.XmlNode).Select(Function(heading) heading.InnerText),
                    [Is].EqualTo({Strings.nLA(11624), Strings.nLA(11876), "A", "B"}))
        Assert.That(document.OuterXml, Does.Not.Contain("hidden"))
        ' The hidden value's text appears only when the legal-values flag is True.
        Assert.That(Export(study, False, True).OuterXml, Does.Contain("hidden"))
    End Sub

    <Test>
    Public Sub ExportSectionItem_RendersEachKindOfItem()
        Dim study As BO.Study = NewStudy()
        Dim items As List(Of BO.SectionItem) = SectionOf(study, 0).SectionItems
        Dim counts As New List(Of Integer())
        For Each item As BO.SectionItem In items
            Dim document As Xml.XmlDocument = StudyXmlExporter.ExportSectionItem(item, False, False, False, False, False, False, False, False)
            ' Each pair holds the number of the first heading kind and the number of the second
            ' heading kind in that item's own document.
            counts.Add({Headings(document, Strings.nLA(12158)), Headings(document, Strings.nLA(12138))})
        Next

        ' a question, an information, and a checkpoint that holds a question
        Assert.That(counts, [Is].EqualTo({New Integer() {1, 0}, New Integer() {0, 1}, New Integer() {1, 1}}))
    End Sub

End Class
