' Builds a data-dictionary report or a per-question export for the study held in BO.ContextClass,
' writing them from text templates in the application's install folder. Each public Generate
' method walks every questionnaire set, questionnaire and section. GetVarScope finds where each
' question sits and which data table it uses. InsertTextLine or InsertChoicesTextLine turns it
' into rows, and the rows are poured into templates by placeholder replacement. Legal-value tables
' with more than 15 entries are named and registered in a ReportBuilder. That builder supplies the
' table count and name lists and writes its own table files last. The class-level fields carry
' state between these steps, so the Generate methods set them up first.
Imports System.IO
Imports System.Text

Namespace App.Reports
Public Class QuestionnaireExporter

    ''' <summary>
    ''' Despite its name, this field holds the data table name that GetVarScope writes through its
    ''' ByRef argument for the question just visited. If no level of a question's parent chain
    ''' matches its scope, the field keeps the value left by the previous question.
    ''' </summary>
    Private ProjectName As String

    ''' <summary>
    ''' The table registry for one Generate call, rebuilt at the start of each call.
    ''' GetAllowedValues reads and adds names to it during the walk, and the Generate methods read
    ''' its count and name lists only after the walk.
    ''' </summary>
    Private oCollection As ReportBuilder

    ''' <summary>
    ''' Set from the file name at the start of each Generate call. fLanguage reads it, so it must be
    ''' assigned before fLanguage is first used.
    ''' </summary>
    Private CurrentExportFile As String

    ''' <summary>
    ''' Recomputed on every read from the current local time, using a format string from the
    ''' resource table.
    ''' </summary>
    Private ReadOnly Property fPeriod() As String
        Get
            Return Date.Now.ToString(ResourceLookup.Strings.nLA(3080))
        End Get
    End Property

    ''' <summary>
    ''' Derives the language from CurrentExportFile as the text after the last occurrence of one
    ''' resource marker, ending before the last occurrence of a second marker when that one is
    ''' present. Example: with the first marker last at index 10 and the second at 15, Substring(11,
    ''' 4) returns the four characters between them. If the first marker is absent, LastIndexOf
    ''' gives -1, so the text starts at index 0.
    ''' </summary>
    Private ReadOnly Property fLanguage() As String
        Get
            Dim lLanguage As String

            ' If the second marker lies before the first, the computed length is negative and
            ' Substring throws ArgumentOutOfRangeException.
            If CurrentExportFile.LastIndexOf(ResourceLookup.Strings.nLA(3124)) >= 0 Then
                lLanguage = CurrentExportFile.Substring(CurrentExportFile.LastIndexOf(ResourceLookup.Strings.nLA(3074)) + 1, CurrentExportFile.LastIndexOf(ResourceLookup.Strings.nLA(3124)) - CurrentExportFile.LastIndexOf(ResourceLookup.Strings.nLA(3074)) - 1)
            Else
                lLanguage = CurrentExportFile.Substring(CurrentExportFile.LastIndexOf(ResourceLookup.Strings.nLA(3074)) + 1)
            End If

            Return lLanguage

        End Get
    End Property

    Private ReadOnly Property fUserName() As String
        Get
            Return System.Environment.UserName
        End Get
    End Property

    ''' <summary>
    ''' Two resource-defined data types are mapped explicitly: one to a fixed resource text and the
    ''' other to the question's screen template. Any other type is lower-cased and has one resource
    ''' substring replaced by another.
    ''' </summary>
    Private Function GetDataType(ByVal pQuestion As BO.Question) As String
        Dim lDataType As String

        lDataType = ""

        Select Case pQuestion.DataType
            Case ResourceLookup.Strings.nLA(3130)
                lDataType = ResourceLookup.Strings.nLA(3160)
            Case ResourceLookup.Strings.nLA(3140)
                lDataType = pQuestion.ScreenTemplate
            Case Else
                lDataType = pQuestion.DataType.ToLower.Replace(ResourceLookup.Strings.nLA(3184), ResourceLookup.Strings.nLA(3204))
        End Select

        Return lDataType
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing. A table with at most 15 entries is written inline as a
    ''' joined list of formatted text/value pairs and is not registered anywhere. A larger table is
    ''' replaced by a variable name registered in oCollection. So a table of exactly 15 entries is
    ''' inlined, and one of 16 becomes a named table that counts toward TableCount and ListNames.
    ''' </summary>
    Private Function GetAllowedValues(ByVal pLVTable As BO.LegalValuesTable) As String
        Dim lReturn As String
        Dim lLVTableVarName As String
        Dim lSuffix As Integer
        Dim lBaseName As String

        lReturn = ""
        lLVTableVarName = ""
        lSuffix = 1
        lBaseName = ""

        If pLVTable Is Nothing Then
            lReturn = ""
        ElseIf pLVTable.LegalValues.Count <= 15 Then
            ' Each entry is formatted from its Text and Value and followed by a fixed resource
            ' separator. The cut below then drops the last seven characters of the joined text.
            For Each lLegalValue As BO.LegalValueItem In pLVTable.LegalValues
                lReturn &= String.Format(ResourceLookup.Strings.nLA(3216), lLegalValue.Text, lLegalValue.Value.ToString) & ResourceLookup.Strings.nLA(3246)
            Next
            If lReturn.Length > 0 Then
                lReturn = lReturn.Substring(0, lReturn.Length - 7)
            End If
        Else
            ' Asking the registry first lets the same table, met from several questions, reuse one
            ' name instead of gaining a suffixed duplicate.
            lLVTableVarName = oCollection.GetTableName(pLVTable)

            ' When GetTableName gives a non-empty name for the table, that name is used as is and
            ' nothing new is generated or registered.
            If String.IsNullOrEmpty(lLVTableVarName) Then

                ' Seven resource-defined substrings are stripped from the table name, one after
                ' another, to form the base of the variable name.
                lLVTableVarName = pLVTable.Name.Replace(ResourceLookup.Strings.nLA(3252), "").Replace(ResourceLookup.Strings.nLA(3074), "").Replace(ResourceLookup.Strings.nLA(3258), "").Replace(ResourceLookup.Strings.nLA(3264), "").Replace(ResourceLookup.Strings.nLA(3270), "").Replace(ResourceLookup.Strings.nLA(3276), "").Replace(ResourceLookup.Strings.nLA(3282), "")

                ' The name is capped at 31 characters. For example, a 40-character stripped name
                ' keeps its first 31 characters.
                If (lLVTableVarName.Length > 31) Then
                    lLVTableVarName = lLVTableVarName.Substring(0, 31)
                End If

                ' A name that stripping has emptied falls back to a fixed resource name, so the
                ' uniqueness loop always starts from non-empty text.
                If String.IsNullOrEmpty(lLVTableVarName) Then lLVTableVarName = ResourceLookup.Strings.nLA(3288)

                lBaseName = lLVTableVarName
                ' The base name is tried first. On a clash the suffix counts up from 1 until HasName
                ' reports the name free. A base that the suffix would push past 31 characters is
                ' cut to make room: for a 31-character base, suffix 1 gives the first 30 characters
                ' plus "1", and suffix 10 gives the first 29 plus "10", so the name stays at 31.
                While oCollection.HasName(lLVTableVarName)
                    If lBaseName.Length + lSuffix.ToString.Length > 31 Then
                        lLVTableVarName = lBaseName.Substring(0, 31 - lSuffix.ToString.Length) & lSuffix.ToString
                    Else
                        lLVTableVarName = lBaseName & lSuffix.ToString
                    End If
                    lSuffix += 1
                End While

                ' Registering the name here is what makes later GetTableName calls for the same
                ' table return it, and what makes HasName report the name as taken for other
                ' tables.
                oCollection.AddTable(pLVTable, lLVTableVarName)
            End If

            lReturn = lLVTableVarName
        End If

        Return lReturn

    End Function

    ''' <summary>
    ''' Fills the four ByRef outputs from the ancestors of pItem. The data table name is taken only
    ''' from the ancestor whose level matches pVariableScope. An output whose level is never met
    ''' keeps the value the caller passed in. For Nothing, all four outputs are cleared, including
    ''' the data table name.
    ''' </summary>
    Private Sub GetVarScope(ByVal pItem As BO.GenericObject, ByRef pSectionName As String, ByRef pQuestionnaireName As String, ByRef pQuestionnaireSetName As String, ByRef pDataTableName As String, ByVal pVariableScope As BO.VariableScopes)
        Dim lIGO As BO.GenericObject
        Dim lIsSection As Boolean

        If pItem IsNot Nothing Then
            lIGO = pItem
            ' The walk moves to the parent before testing, so pItem's own type is never examined.
            ' It relies on the chain reaching a BO.QuestionnaireSet. A Nothing parent before that
            ' point would make the next step read Parent of Nothing.
            While Not TypeOf lIGO Is BO.QuestionnaireSet
                lIGO = lIGO.Parent
                lIsSection = TypeOf lIGO Is BO.Section

                ' Each match overwrites the previous one. Should sections nest, the outermost
                ' section met on the way up is the one whose name and table are kept.
                If lIsSection Then
                    pSectionName = lIGO.Name
                    If pVariableScope = BO.VariableScopes.Section Then
                        pDataTableName = lIGO.DataTableName
                    End If

                ElseIf TypeOf lIGO Is BO.Questionnaire Then
                    pQuestionnaireName = lIGO.Name
                    If pVariableScope = BO.VariableScopes.Instrument Then
                        pDataTableName = lIGO.DataTableName
                    End If

                ElseIf TypeOf lIGO Is BO.QuestionnaireSet Then
                    pQuestionnaireSetName = lIGO.Name
                    If pVariableScope = BO.VariableScopes.QuestionnaireSet Then
                        pDataTableName = lIGO.DataTableName
                    End If
                End If
            End While
        Else
            pSectionName = ""
            pQuestionnaireName = ""
            pQuestionnaireSetName = ""
            pDataTableName = ""
        End If

    End Sub

    ''' <summary>
    ''' Maps an integer to the member name of the given enum type and then swaps one resource
    ''' substring for another. [Enum].GetName returns Nothing for a value the enum does not define,
    ''' so .Replace would then throw.
    ''' </summary>
    Private Function GetEnumerationWithParam(ByVal pEnumParam As Integer, ByVal pEnumerator As Type) As String
        Return [Enum].GetName(pEnumerator, pEnumParam).Replace(ResourceLookup.Strings.nLA(3288), ResourceLookup.Strings.nLA(3294))
    End Function

    ''' <summary>
    ''' Adds report rows for one question to pVarCol, keyed by variable name with the dictionary's
    ''' default case-sensitive comparison. A key already present is not replaced; SetQuestionText
    ''' appends this occurrence's location and data table to the existing row. The function returns
    ''' True only when the plain branch adds a new row. Both multi-variable branches and every merge
    ''' return False.
    ''' </summary>
    Private Function InsertTextLine(ByVal pQuestion As BO.Question, ByRef pVarCol As Dictionary(Of String, ReportRow), ByVal pDataTableName As String, ByVal pQuestionnaireSetName As String, ByVal pQuestionnaireName As String, ByVal pSectionName As String) As Boolean
        Dim lIsComboBox As Boolean
        Dim lCurrentVarName As String
        Dim lNewItem As ReportRow

        ' Both sides are lower-cased, so the screen template matches the resource text regardless
        ' of case.
        lIsComboBox = pQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(3300).ToLower

        If lIsComboBox Then

            If Not String.IsNullOrEmpty(pQuestion.LegalValueTable) Then

                lCurrentVarName = ""

                ' One row is made per legal value, named VariableName followed by the value's
                ' ShortName. A non-empty table name must resolve through GetLegalValuesByName,
                ' because LegalValues is read without a null check. These rows carry no allowed
                ' values and no range, and they do not call GetAllowedValues, so the table is
                ' never registered in oCollection from here.
                For Each lLVItem As BO.LegalValueItem In BO.Study.GetLegalValuesByName(pQuestion.LegalValueTable).LegalValues

                    lCurrentVarName = pQuestion.VariableName & lLVItem.ShortName

                    ' A name already in the dictionary, for example the same question variable
                    ' reached through several paths, only gains another location.
                    If pVarCol.ContainsKey(lCurrentVarName) Then
                        SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
                    Else
                        lNewItem = New ReportRow
                        lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                        lNewItem.DataType = ResourceLookup.Strings.nLA(3160)
                        lNewItem.AllowedValues = ""
                        lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                        lNewItem.QuestionText = String.Format(ResourceLookup.Strings.nLA(3370), pQuestion.GroupText, pQuestion.MainText, lLVItem.Text)
                        lNewItem.Range = ""
                        lNewItem.VariableName = lCurrentVarName

                        pVarCol.Add(lNewItem.VariableName, lNewItem)
                    End If
                Next
            End If

            Return False

        ElseIf pQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(3400).ToLower Then

            ' This template expands into seven fixed rows, each named VariableName plus a resource
            ' suffix. Each row has its own fixed data type and question text taken from the
            ' resource table, not from the question.
            lCurrentVarName = ""
            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3424)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3440)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3458)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3482)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3440)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3498)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3522)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3204)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3532)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3550)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3204)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3560)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3578)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3440)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3590)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3610)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3440)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3622)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            lCurrentVarName = pQuestion.VariableName & ResourceLookup.Strings.nLA(3642)

            If pVarCol.ContainsKey(lCurrentVarName) Then
                SetQuestionText(pQuestion, pVarCol.Item(lCurrentVarName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)
            Else
                lNewItem = New ReportRow
                lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
                lNewItem.DataType = ResourceLookup.Strings.nLA(3652)
                lNewItem.AllowedValues = ""
                lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
                lNewItem.QuestionText = ResourceLookup.Strings.nLA(3670)
                lNewItem.Range = ""
                lNewItem.VariableName = lCurrentVarName

                pVarCol.Add(lNewItem.VariableName, lNewItem)
            End If

            Return False

        Else
            ' A repeated plain variable keeps the text, type, allowed values and range of its
            ' first occurrence. Only the location and data table lists grow.
            If pVarCol.ContainsKey(pQuestion.VariableName) Then
                SetQuestionText(pQuestion, pVarCol.Item(pQuestion.VariableName), pDataTableName, pQuestionnaireSetName, pQuestionnaireName, pSectionName)

                Return False
            End If

            lNewItem = New ReportRow

            lNewItem.DataTableNames = ResourceLookup.Strings.nLA(3320) & pDataTableName
            lNewItem.DataType = GetDataType(pQuestion)
            ' This call may register a table name in oCollection as a side effect. That is why the
            ' counts and lists read after the walk include tables found here.
            lNewItem.AllowedValues = GetAllowedValues(BO.Study.GetLegalValuesByName(pQuestion.LegalValueTable))
            lNewItem.Locations = String.Format(ResourceLookup.Strings.nLA(3330), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)
            lNewItem.QuestionText = String.Format(ResourceLookup.Strings.nLA(3688), pQuestion.GroupText, pQuestion.MainText)

            ' The range text is set only when at least one bound is given. With both bounds empty,
            ' Range keeps whatever ReportRow starts with.
            If Not String.IsNullOrEmpty(pQuestion.AbsoluteMaximum) Or Not String.IsNullOrEmpty(pQuestion.AbsoluteMinimum) Then
                If String.IsNullOrEmpty(pQuestion.AbsoluteMaximum) Then
                    lNewItem.Range = String.Format(ResourceLookup.Strings.nLA(3706), pQuestion.AbsoluteMinimum)
                ElseIf String.IsNullOrEmpty(pQuestion.AbsoluteMinimum) Then
                    lNewItem.Range = String.Format(ResourceLookup.Strings.nLA(3732), pQuestion.AbsoluteMaximum)
                Else
                    lNewItem.Range = String.Format(ResourceLookup.Strings.nLA(3758), pQuestion.AbsoluteMinimum, pQuestion.AbsoluteMaximum)
                End If
            End If

            lNewItem.VariableName = pQuestion.VariableName

            pVarCol.Add(lNewItem.VariableName, lNewItem)

            ' True marks the only case where a new row for pQuestion.VariableName itself was
            ' created.
            Return True
        End If

    End Function

    ''' <summary>
    ''' Despite its name, this routine leaves QuestionText untouched. It appends a separator and a
    ''' formatted location to Locations, and then appends a separator and the data table name to
    ''' DataTableNames. The location format used here is a different resource from the one used when
    ''' a row is first created.
    ''' </summary>
    Private Sub SetQuestionText(ByVal pQuestion As BO.Question, ByVal pCurrentVar As ReportRow, ByVal pDataTableName As String, ByVal pQuestionnaireSetName As String, ByVal pQuestionnaireName As String, ByVal pSectionName As String)

        pCurrentVar.Locations &= ResourceLookup.Strings.nLA(3246) & String.Format(ResourceLookup.Strings.nLA(3816), pQuestionnaireSetName, pQuestionnaireName, pSectionName, pQuestion.Number)

        pCurrentVar.DataTableNames &= ResourceLookup.Strings.nLA(3868) & pDataTableName
    End Sub

    ''' <summary>
    ''' Produces the body of the report's row section by filling one resource template per ReportRow
    ''' and concatenating the results in the dictionary's enumeration order.
    ''' </summary>
    Private Function GetEncuestaSetList(ByVal PQWSheetTextCol As Dictionary(Of String, ReportRow)) As String

        Dim lQWSheetTextBuilder As StringBuilder

        lQWSheetTextBuilder = New StringBuilder

        Dim lCurrentItem As StringBuilder

        For Each lQuestionItem As ReportRow In PQWSheetTextCol.Values

            lCurrentItem = New StringBuilder

            lCurrentItem.Append(ResourceLookup.Strings.nLA(3892))

            ' Each Replace acts on every occurrence in the same buffer, in this order. A value
            ' inserted early is therefore searched again by the later replacements.
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5110), lQuestionItem.VariableName)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5142), lQuestionItem.QuestionText)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5166), lQuestionItem.DataType)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5190), lQuestionItem.AllowedValues)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5218), lQuestionItem.Range)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5236), lQuestionItem.Locations)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5260), lQuestionItem.DataTableNames)

            lQWSheetTextBuilder.Append(lCurrentItem)

        Next

        Return lQWSheetTextBuilder.ToString

    End Function

    ''' <summary>
    ''' Recursively visits a section item. Check points are descended into, each child in turn. A
    ''' question is turned into report rows if it passes the name test and has a parent. Any other
    ''' item, including Nothing, is ignored.
    ''' </summary>
    Private Sub CheckVarCol(ByVal pSectionItem As BO.SectionItem, ByRef pCurrentVarCol As Dictionary(Of String, ReportRow))

        Dim lQuestionnaireSetName As String = ""
        Dim lQuestionnaireName As String = ""
        Dim lSectionName As String = ""

        Dim lCheckPoint As BO.CheckPoint
        Dim lQuestion As BO.Question

        Dim lIsValidQuestion As Boolean

        ' Select Case True runs the first Case whose TypeOf test holds. For Nothing, both tests
        ' are False and Case Else applies.
        Select Case True
            Case TypeOf pSectionItem Is BO.CheckPoint

                lCheckPoint = pSectionItem
                If lCheckPoint IsNot Nothing Then

                    For Each lChildItem As BO.SectionItem In lCheckPoint.SectionItems
                        CheckVarCol(lChildItem, pCurrentVarCol)
                    Next
                End If

            Case TypeOf pSectionItem Is BO.Question

                lQuestion = pSectionItem
                ' A question qualifies when its variable name has non-whitespace text, or when its
                ' lowered screen template equals the resource text. The resource text is compared
                ' as is, so it matches only if it is already lowercase. Because Or evaluates both
                ' operands, ScreenTemplate is read, and must be non-null, even when the name alone
                ' qualifies.
                lIsValidQuestion = (lQuestion IsNot Nothing) AndAlso _
                                   ((Not String.IsNullOrEmpty(lQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(lQuestion.VariableName.Trim)) Or (lQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(5286)))

            Case Else
                lIsValidQuestion = False

        End Select

        If lIsValidQuestion Then
            ' Questions without a parent are skipped, which also keeps GetVarScope from walking a
            ' chain that has no start.
            If lQuestion.Parent IsNot Nothing Then

                ' ProjectName is passed as the ByRef data table output, so this call updates the
                ' shared field that InsertTextLine then receives.
                GetVarScope(lQuestion, lSectionName, lQuestionnaireName, lQuestionnaireSetName, ProjectName, lQuestion.VariableScope)

                InsertTextLine(lQuestion, pCurrentVarCol, ProjectName, lQuestionnaireSetName, lQuestionnaireName, lSectionName)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the same qualification test as CheckVarCol to variables attached directly to a set,
    ''' questionnaire or section, after converting each one with ToQuestion.
    ''' </summary>
    Private Sub CheckVariable(ByVal pVariableList As List(Of BO.Variable), ByRef pCurrentVarCol As Dictionary(Of String, ReportRow))
        Dim lQuestion As BO.Question

        Dim lQuestionnaireSetName As String = ""
        Dim lQuestionnaireName As String = ""
        Dim lSectionName As String = ""
        ' The three name locals are declared outside the loop and GetVarScope only writes the
        ' levels it meets. A variable whose chain lacks a level reuses the name found for the
        ' previous variable in this list.
        For Each lVariable As BO.Variable In pVariableList
            lQuestion = lVariable.ToQuestion

            If lQuestion IsNot Nothing AndAlso _
            ((Not String.IsNullOrEmpty(lQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(lQuestion.VariableName.Trim)) Or (lQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(5286))) Then

                If lQuestion.Parent IsNot Nothing Then
                    ' The scope walk starts from the variable itself, so its parent's own level is
                    ' examined.
                    GetVarScope(lQuestion, lSectionName, lQuestionnaireName, lQuestionnaireSetName, ProjectName, lQuestion.VariableScope)

                    InsertTextLine(lQuestion, pCurrentVarCol, ProjectName, lQuestionnaireSetName, lQuestionnaireName, lSectionName)

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends one ExportRow per question to the list, with no merging. A question reached twice
    ''' appears twice. Its parameter order differs from InsertTextLine: the data table name comes
    ''' last here.
    ''' </summary>
    Private Sub InsertChoicesTextLine(ByVal pQuestion As BO.Question, ByRef pChoicesTextCol As List(Of ExportRow), ByVal pQuestionnaireSetName As String, ByVal pQuestionnaireName As String, ByVal pSectionName As String, ByVal pDataTableName As String)
        Dim lExportFieldItem As ExportRow

        lExportFieldItem = New ExportRow

        lExportFieldItem.QuestionnaireSetName = pQuestionnaireSetName
        lExportFieldItem.QuestionnaireName = pQuestionnaireName
        lExportFieldItem.SectionName = pSectionName
        lExportFieldItem.Number = pQuestion.Number
        ' Every exported question passes through GetAllowedValues, whatever its template. Any of
        ' its tables with more than 15 entries is therefore registered in oCollection, unlike in
        ' the report, where only plain questions do so.
        lExportFieldItem.AllowedValues = GetAllowedValues(BO.Study.GetLegalValuesByName(pQuestion.LegalValueTable))
        ' Required is rendered as one of two resource texts.
        lExportFieldItem.Required = If(pQuestion.Required, ResourceLookup.Strings.nLA(5306), ResourceLookup.Strings.nLA(5316))
        ' The scope is written as the enum member name. An undefined scope value gives Nothing.
        lExportFieldItem.VariableScope = [Enum].GetName(GetType(BO.VariableScopes), pQuestion.VariableScope)
        lExportFieldItem.DataTableName = pDataTableName
        lExportFieldItem.QuestionText = String.Format(ResourceLookup.Strings.nLA(3688), pQuestion.GroupText, pQuestion.MainText)

        ' For this template, the export lists every per-choice variable name in one field instead
        ' of making one row per choice. Each name is followed by a separator, and the last six
        ' characters of the joined text are removed after the loop.
        If pQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(3300).ToLower Then
            lExportFieldItem.VariableNames = ""

            ' As in the report, an empty table name adds no names. A non-empty name must resolve
            ' through GetLegalValuesByName, because LegalValues is read without a null check.
            If Not String.IsNullOrEmpty(pQuestion.LegalValueTable) Then
                For Each lChoiceItem As BO.LegalValueItem In BO.Study.GetLegalValuesByName(pQuestion.LegalValueTable).LegalValues

                    lExportFieldItem.VariableNames &= pQuestion.VariableName & lChoiceItem.ShortName & ResourceLookup.Strings.nLA(5324)

                Next
            End If

            If Not String.IsNullOrEmpty(lExportFieldItem.VariableNames) Then
                lExportFieldItem.VariableNames = lExportFieldItem.VariableNames.Remove(lExportFieldItem.VariableNames.Length - 6)
            End If

        ElseIf pQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(3400).ToLower Then
            ' The names are built from six resource suffixes plus the same final suffix the report
            ' uses for its last fixed row. They are concatenated directly, with no trailing text
            ' removed.
            lExportFieldItem.VariableNames = pQuestion.VariableName & ResourceLookup.Strings.nLA(5342)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(5372)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(5402)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(5426)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(5450)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(5476)
            lExportFieldItem.VariableNames &= pQuestion.VariableName & ResourceLookup.Strings.nLA(3642)

        Else
            lExportFieldItem.VariableNames = pQuestion.VariableName

        End If

        lExportFieldItem.DataType = GetDataType(pQuestion)

        ' Same range rule as the report rows: one bound, both bounds, or nothing. With neither
        ' bound given, Range is left unset.
        If Not String.IsNullOrEmpty(pQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(pQuestion.AbsoluteMinimum) Then
            lExportFieldItem.Range = String.Format(ResourceLookup.Strings.nLA(3758), pQuestion.AbsoluteMinimum, pQuestion.AbsoluteMaximum)
        ElseIf String.IsNullOrEmpty(pQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(pQuestion.AbsoluteMinimum) Then
            lExportFieldItem.Range = String.Format(ResourceLookup.Strings.nLA(3706), pQuestion.AbsoluteMinimum)
        ElseIf Not String.IsNullOrEmpty(pQuestion.AbsoluteMaximum) And String.IsNullOrEmpty(pQuestion.AbsoluteMinimum) Then
            lExportFieldItem.Range = String.Format(ResourceLookup.Strings.nLA(3732), pQuestion.AbsoluteMaximum)
        End If

        pChoicesTextCol.Add(lExportFieldItem)

    End Sub

    ''' <summary>
    ''' Builds the export body by filling one resource template per ExportRow, replacing twelve
    ''' placeholders in sequence, and concatenating the results in list order. The Range placeholder
    ''' is the same resource key as in the report template.
    ''' </summary>
    Private Function GetChoiceTextList(ByVal pChoicesTextCol As List(Of ExportRow)) As String
        Dim lQWSheetChoiceTextBuilder As StringBuilder
        Dim lCurrentItem As StringBuilder

        lQWSheetChoiceTextBuilder = New StringBuilder

        For Each lTableValue As ExportRow In pChoicesTextCol

            lCurrentItem = New StringBuilder

            lCurrentItem.Append(ResourceLookup.Strings.nLA(5502))

            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8006), lTableValue.QuestionnaireSetName)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8046), lTableValue.QuestionnaireName)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8080), lTableValue.SectionName)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8102), lTableValue.Number)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8140), lTableValue.VariableNames)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8174), lTableValue.QuestionText)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8200), lTableValue.DataType)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(5218), lTableValue.Range)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8226), lTableValue.AllowedValues)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8256), lTableValue.Required)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8292), lTableValue.VariableScope)
            lCurrentItem = lCurrentItem.Replace(ResourceLookup.Strings.nLA(8328), lTableValue.DataTableName)

            lQWSheetChoiceTextBuilder.Append(lCurrentItem)
        Next

        Return lQWSheetChoiceTextBuilder.ToString

    End Function

    ''' <summary>
    ''' The export counterpart of CheckVarCol. It recurses into check points, applies the same name
    ''' test, requires a parent, resolves scope into ProjectName, and appends an ExportRow.
    ''' </summary>
    Private Sub CheckDataTypeChoicesTable(ByVal pSectionItem As BO.SectionItem, ByRef pChoicesTextCol As List(Of ExportRow))

        Dim lQuestion As BO.Question

        Dim lQuestionnaireSetName As String = ""
        Dim lQuestionnaireName As String = ""
        Dim lSectionName As String = ""

        Dim lCheckPoint As BO.CheckPoint

        Select Case True
            Case TypeOf pSectionItem Is BO.CheckPoint

                lCheckPoint = pSectionItem
                If lCheckPoint IsNot Nothing Then

                    For Each lChildItem As BO.SectionItem In lCheckPoint.SectionItems
                        CheckDataTypeChoicesTable(lChildItem, pChoicesTextCol)
                    Next
                End If

            Case TypeOf pSectionItem Is BO.Question

                lQuestion = pSectionItem
                If lQuestion IsNot Nothing AndAlso _
                ((Not String.IsNullOrEmpty(lQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(lQuestion.VariableName.Trim)) Or (lQuestion.ScreenTemplate.ToLower = ResourceLookup.Strings.nLA(5286))) Then

                    If lQuestion.Parent IsNot Nothing Then
                        GetVarScope(lQuestion, lSectionName, lQuestionnaireName, lQuestionnaireSetName, ProjectName, lQuestion.VariableScope)
                        InsertChoicesTextLine(lQuestion, pChoicesTextCol, lQuestionnaireSetName, lQuestionnaireName, lSectionName, ProjectName)

                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Order matters here. Setting CurrentExportFile first lets fLanguage work. A fresh
    ''' ReportBuilder must exist before the walk, because GetAllowedValues uses it. The registry is
    ''' read only after the walk is complete. Five template-based files are written, then the
    ''' builder writes its tables into the export folder. Each StreamWriter uses Encoding.UTF8,
    ''' which writes a byte-order mark, and overwrites any existing file.
    ''' </summary>
    Public Sub GenerateReport(ByVal pFileName As String)
        Dim lQWSheetTextCol As Dictionary(Of String, ReportRow)

        Dim lQWSheetContent As StringBuilder

        Dim lQWSheetReader As StreamReader

        Dim lQWSheetFieldsWriter As StreamWriter

        Dim lExportDir As String

        Dim lInstallDir As String

        Dim lSectionItem As BO.SectionItem

        CurrentExportFile = pFileName

        lQWSheetTextCol = New Dictionary(Of String, ReportRow)
        ' Table names are registered per call, so a second Generate call starts with an empty
        ' registry and may assign names differently.
        oCollection = New ReportBuilder(fLanguage)

        ' The export folder sits beside the chosen file and is named from a resource prefix, the
        ' language and a resource suffix. CreateDirectory runs only when the folder is missing.
        lExportDir = New FileInfo(pFileName).DirectoryName & ResourceLookup.Strings.nLA(3074) & fLanguage & ResourceLookup.Strings.nLA(8356)
        lInstallDir = System.Windows.Forms.Application.StartupPath & ResourceLookup.Strings.nLA(8372)

        If Not Directory.Exists(lExportDir) Then Directory.CreateDirectory(lExportDir)

        ' At each level the attached variables are visited before the level below. Because rows
        ' are merged by name, the first occurrence met in this order fixes a row's text, type and
        ' range.
        For Each lQuestionnaireSet As BO.QuestionnaireSet In BO.ContextClass.Study.QuestionnarieSets
            CheckVariable(lQuestionnaireSet.Variables, lQWSheetTextCol)

            For Each lQuestionnaire As BO.Questionnaire In lQuestionnaireSet.Questionnaires
                CheckVariable(lQuestionnaire.Variables, lQWSheetTextCol)

                For Each lSection As BO.Section In lQuestionnaire.Sections

                    CheckVariable(lSection.Variables, lQWSheetTextCol)

                    For Each lSectionItem In lSection.SectionItems

                        CheckVarCol(lSectionItem, lQWSheetTextCol)

                    Next
                Next
            Next
        Next

        lQWSheetContent = New StringBuilder

        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8450))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8484), Me.fUserName)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8508), fPeriod)
        ' The count and the three name lists are read only after the walk, so they reflect every
        ' table GetAllowedValues registered.
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8522), (oCollection.TableCount() + 1).ToString)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8544), oCollection.ListNames())
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8592), oCollection.ListNames())
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8636), oCollection.ListNames())

        ' The main template output goes to the chosen file itself. The other outputs go into the
        ' export folder.
        lQWSheetFieldsWriter = New StreamWriter(CurrentExportFile, False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8672))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8736), oCollection.ListNames())

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(8772), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        ' This template is copied as is, with no placeholder replaced.
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8802))
        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(8870), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8904))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8968), oCollection.ListNames())

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(9004), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(9034))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        ' The row list is inserted last, into a template that otherwise receives only the
        ' language.
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(9116), Me.GetEncuestaSetList(lQWSheetTextCol))

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(9148), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        ' The builder writes its registered tables into the export folder, given the install
        ' folder from which the templates are read.
        oCollection.WriteTables(lExportDir, lInstallDir)

    End Sub

    ''' <summary>
    ''' Mirrors GenerateReport but builds one ExportRow per question, with a different final
    ''' template. Unlike GenerateReport, variables attached directly to sets, questionnaires and
    ''' sections are not visited; only section items and their check-point children are. The final
    ''' output has the same file name as the report's final output, so running either method
    ''' overwrites the other's file in the same folder.
    ''' </summary>
    Public Sub GenerateExport(ByVal pFileName As String)

        Dim lQWSheetChoicesTextCol As List(Of ExportRow)

        Dim lQWSheetContent As StringBuilder

        Dim lQWSheetReader As StreamReader
        Dim lQWSheetFieldsWriter As StreamWriter

        Dim lExportDir As String

        Dim lInstallDir As String

        Dim lCreateExportDir As Boolean

        Dim lSectionItem As BO.SectionItem

        CurrentExportFile = pFileName

        lQWSheetChoicesTextCol = New List(Of ExportRow)
        oCollection = New ReportBuilder(fLanguage)

        lExportDir = New FileInfo(pFileName).DirectoryName & ResourceLookup.Strings.nLA(3074) & fLanguage & ResourceLookup.Strings.nLA(8356)
        lInstallDir = System.Windows.Forms.Application.StartupPath & ResourceLookup.Strings.nLA(8372)
        lCreateExportDir = Not Directory.Exists(lExportDir)

        If lCreateExportDir Then Directory.CreateDirectory(lExportDir)

        ' Tables are registered during this walk through InsertChoicesTextLine, so the counts and
        ' name lists written below depend on it having finished.
        For Each lQuestionnaireSet As BO.QuestionnaireSet In BO.ContextClass.Study.QuestionnarieSets

            For Each lQuestionnaire As BO.Questionnaire In lQuestionnaireSet.Questionnaires

                For Each lSection As BO.Section In lQuestionnaire.Sections

                    For Each lSectionItem In lSection.SectionItems

                        CheckDataTypeChoicesTable(lSectionItem, lQWSheetChoicesTextCol)

                    Next
                Next
            Next
        Next

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8450))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8484), Me.fUserName)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8508), fPeriod)
        ' Read after the walk, so every table with more than 15 entries met in any exported
        ' question is counted.
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8522), (oCollection.TableCount() + 1).ToString)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8544), oCollection.ListNames())
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8592), oCollection.ListNames())
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8636), oCollection.ListNames())

        lQWSheetFieldsWriter = New StreamWriter(CurrentExportFile, False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8672))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8736), oCollection.ListNames())

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(8772), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8802))
        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(8870), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(8904))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(8968), oCollection.ListNames())

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(9004), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        lQWSheetContent = New StringBuilder
        ' The final template differs from the report's, while the output name on the writer below
        ' is the same.
        lQWSheetReader = New StreamReader(lInstallDir & ResourceLookup.Strings.nLA(9178))
        lQWSheetContent.Append(lQWSheetReader.ReadToEnd)
        lQWSheetReader.Close()

        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(1658), fLanguage)
        lQWSheetContent = lQWSheetContent.Replace(ResourceLookup.Strings.nLA(9260), Me.GetChoiceTextList(lQWSheetChoicesTextCol))

        lQWSheetFieldsWriter = New StreamWriter(lExportDir & ResourceLookup.Strings.nLA(9148), False, System.Text.Encoding.UTF8)
        lQWSheetFieldsWriter.Write(lQWSheetContent.ToString)
        lQWSheetFieldsWriter.Flush()
        lQWSheetFieldsWriter.Close()

        ' As in GenerateReport, the builder's tables are written last, after all template outputs.
        oCollection.WriteTables(lExportDir, lInstallDir)

    End Sub

End Class
End Namespace
