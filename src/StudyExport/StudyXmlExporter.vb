' Turns a study object tree, or a single set, questionnaire, section or section item, into an
' XmlDocument of nested elements whose element and attribute names all come from
' ResourceLookup.Strings.nLA. Each public Export function copies its option flags into shared
' fields, calls CreateSheet to get a fresh document and its content element, and appends the tree
' built by the Explore functions. It then appends the block from GetMetadataProperty and returns
' the shared doc. The Explore functions call downward level by level, and each row's indentation
' text is read from the shared TAB builder, which IncreaseIndent and DecreaseIndent grow and
' shrink around every nested level. Legal values tables met while exploring are gathered in
' legalValuesTables and listed, sorted, in the metadata block. Because all state is shared, export
' calls must not overlap, and InitializeHeaders must have run before any export with the go-to
' flag set.
Namespace StudyExport
''' <summary>
''' All members are Shared and every export works through the shared fields below, so an instance
''' gives access to nothing extra.
''' </summary>
Public Class StudyXmlExporter
    ''' <summary>
    ''' Every helper creates its nodes from this field, and XmlNode.AppendChild rejects a node
    ''' created by a different document, so everything built for one export must come from the same
    ''' instance. CreateSheet assigns a new document at the start of each export.
    ''' </summary>
    Private Shared doc As System.Xml.XmlDocument
    ''' <summary>
    ''' Collects, without duplicates, the legal values tables met in one screen-template case of
    ''' ExploreVariable. CreateSheet resets it and GetMetadataProperty reads it, so it must be
    ''' filled before the metadata block is built.
    ''' </summary>
    Private Shared legalValuesTables As List(Of BO.LegalValuesTable)
    ''' <summary>
    ''' Holds the current indentation text, one resource unit per open nesting level;
    ''' CreateIndentCell copies it into each row.
    ''' </summary>
    Private Shared TAB As System.Text.StringBuilder
    ''' <summary>
    ''' Gates the variable-name subheadings written by the set, questionnaire and section explorers,
    ''' together with each object's own HasVariables and a non-empty Variables list.
    ''' </summary>
    Private Shared withVariables As Boolean
    ''' <summary>
    ''' Turns on three outputs: the variable-name cell in question rows, the seven formatted lines
    ''' of one screen template and the per-value text nodes of another.
    ''' </summary>
    Private Shared addVarIfProxy As Boolean
    ''' <summary>
    ''' When set, select options show the text together with the value, and one list template adds a
    ''' value line after each label.
    ''' </summary>
    Private Shared addVarInstructions As Boolean
    ''' <summary>
    ''' Only the condition cell of checkpoint rows depends on this flag.
    ''' </summary>
    Private Shared addVarNotes As Boolean
    ''' <summary>
    ''' When set, each set, questionnaire and section gets a second subheading followed by one of
    ''' the three logic header lists.
    ''' </summary>
    Private Shared addVarGoTo As Boolean
    ''' <summary>
    ''' When set, every information, question and checkpoint row carries its path from GetItemPath
    ''' right after the indent cell.
    ''' </summary>
    Private Shared addVarInitValue As Boolean
    ''' <summary>
    ''' When set, legal values marked Hidden are written too, both in the per-question lists and in
    ''' the metadata tables; otherwise they are skipped in both places.
    ''' </summary>
    Private Shared addVarLegalValues As Boolean
    ''' <summary>
    ''' When set, a page-break element follows the items of every section.
    ''' </summary>
    Private Shared addVarIdTypeLengthLabelVvNMno As Boolean
    ''' <summary>
    ''' CheckpointLogic, RefLogic and Namelogic stay Nothing until InitializeHeaders fills them.
    ''' ExploreQuestionnaireSet, ExploreQuestionnaire and ExploreSection, in that order, pass them
    ''' to CreateHead when addVarGoTo is set.
    ''' </summary>
    Private Shared CheckpointLogic As List(Of String)
    Private Shared RefLogic As List(Of String)
    Private Shared Namelogic As List(Of String)
#Region "GeneralVariables"
    ''' <summary>
    ''' Runs once before the class is first used, so every flag starts False and TAB starts empty.
    ''' The three logic lists are not built here and need InitializeHeaders.
    ''' </summary>
    Shared Sub New()
        TAB = New System.Text.StringBuilder("")
        withVariables = False
        addVarIfProxy = False
        addVarInstructions = False
        addVarNotes = False
        addVarGoTo = False
        addVarInitValue = False
        addVarLegalValues = False
        addVarIdTypeLengthLabelVvNMno = False
    End Sub
    ''' <summary>
    ''' Nothing to initialize, since the class keeps no instance state.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds new lists on each call instead of appending to the old ones, so calling it again does
    ''' not duplicate entries. CheckpointLogic gets 22 resource strings, while RefLogic and
    ''' Namelogic each get 19 from the same keys in the same order. CheckpointLogic differs from
    ''' them in its second and third entries and has three extra entries before its last one.
    ''' </summary>
    Public Shared Sub InitializeHeaders()
        CheckpointLogic = New List(Of String)
        RefLogic = New List(Of String)
        Namelogic = New List(Of String)

        ' The order of these Add calls is the order in which CreateHead writes the names, one
        ' indent level below the go-to subheading.
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9826))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9848))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9878))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9924))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9954))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(9984))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10020))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10046))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10082))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10118))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10154))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10196))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10228))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10270))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10308))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10346))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10390))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10424))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10468))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10510))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10538))
        CheckpointLogic.Add(ResourceLookup.Strings.nLA(10564))

        RefLogic.Add(ResourceLookup.Strings.nLA(9826))
        RefLogic.Add(ResourceLookup.Strings.nLA(10590))
        RefLogic.Add(ResourceLookup.Strings.nLA(10654))
        RefLogic.Add(ResourceLookup.Strings.nLA(9924))
        RefLogic.Add(ResourceLookup.Strings.nLA(9954))
        RefLogic.Add(ResourceLookup.Strings.nLA(9984))
        RefLogic.Add(ResourceLookup.Strings.nLA(10020))
        RefLogic.Add(ResourceLookup.Strings.nLA(10046))
        RefLogic.Add(ResourceLookup.Strings.nLA(10082))
        RefLogic.Add(ResourceLookup.Strings.nLA(10118))
        RefLogic.Add(ResourceLookup.Strings.nLA(10154))
        RefLogic.Add(ResourceLookup.Strings.nLA(10196))
        RefLogic.Add(ResourceLookup.Strings.nLA(10228))
        RefLogic.Add(ResourceLookup.Strings.nLA(10270))
        RefLogic.Add(ResourceLookup.Strings.nLA(10308))
        RefLogic.Add(ResourceLookup.Strings.nLA(10346))
        RefLogic.Add(ResourceLookup.Strings.nLA(10390))
        RefLogic.Add(ResourceLookup.Strings.nLA(10424))
        RefLogic.Add(ResourceLookup.Strings.nLA(10564))

        Namelogic.Add(ResourceLookup.Strings.nLA(9826))
        Namelogic.Add(ResourceLookup.Strings.nLA(10590))
        Namelogic.Add(ResourceLookup.Strings.nLA(10654))
        Namelogic.Add(ResourceLookup.Strings.nLA(9924))
        Namelogic.Add(ResourceLookup.Strings.nLA(9954))
        Namelogic.Add(ResourceLookup.Strings.nLA(9984))
        Namelogic.Add(ResourceLookup.Strings.nLA(10020))
        Namelogic.Add(ResourceLookup.Strings.nLA(10046))
        Namelogic.Add(ResourceLookup.Strings.nLA(10082))
        Namelogic.Add(ResourceLookup.Strings.nLA(10118))
        Namelogic.Add(ResourceLookup.Strings.nLA(10154))
        Namelogic.Add(ResourceLookup.Strings.nLA(10196))
        Namelogic.Add(ResourceLookup.Strings.nLA(10228))
        Namelogic.Add(ResourceLookup.Strings.nLA(10270))
        Namelogic.Add(ResourceLookup.Strings.nLA(10308))
        Namelogic.Add(ResourceLookup.Strings.nLA(10346))
        Namelogic.Add(ResourceLookup.Strings.nLA(10390))
        Namelogic.Add(ResourceLookup.Strings.nLA(10424))
        Namelogic.Add(ResourceLookup.Strings.nLA(10564))
    End Sub
#End Region

#Region "Metadata properties enumeration."
    ''' <summary>
    ''' The flags must be stored before the Explore call, because every explorer reads them.
    ''' CreateSheet reads none of them, so the other Export functions can create the sheet first
    ''' with the same result.
    ''' </summary>
    Public Shared Function ExportStudy(ByVal study As BO.Study, ByVal vars As Boolean, ByVal addVarIfProxy As Boolean, _
                                       ByVal addVarInstructions As Boolean, ByVal addVarNotes As Boolean, ByVal addVarGoTo As Boolean, _
                                       ByVal addVarInitValue As Boolean, ByVal addVarIdTypeLengthLabelVvNMno As Boolean, _
                                       ByVal addVarLegalValues As Boolean) As System.Xml.XmlDocument
        withVariables = vars
        StudyXmlExporter.addVarIfProxy = addVarIfProxy
        StudyXmlExporter.addVarInstructions = addVarInstructions
        StudyXmlExporter.addVarNotes = addVarNotes
        StudyXmlExporter.addVarGoTo = addVarGoTo
        StudyXmlExporter.addVarInitValue = addVarInitValue
        StudyXmlExporter.addVarIdTypeLengthLabelVvNMno = addVarIdTypeLengthLabelVvNMno
        StudyXmlExporter.addVarLegalValues = addVarLegalValues

        ' CreateSheet returns the content element inside the body, not the document root, so the
        ' tree and then the metadata both land there in the order appended.
        Dim rootElement As System.Xml.XmlElement = CreateSheet(study.Name)
        rootElement.AppendChild(ExploreStudy(study))
        ' This call must follow the Explore call, because GetMetadataProperty lists only the
        ' tables that ExploreVariable put into legalValuesTables; building it earlier would leave
        ' that part out.
        rootElement.AppendChild(GetMetadataProperty())
        ' The caller receives the document object itself; a later export assigns a new document to
        ' the field and does not change this one.
        Return doc
    End Function
    ''' <summary>
    ''' Starts the tree at a set, whose heading keeps level 2 in CreateFirstHead, so the content
    ''' part has no level-1 heading. The metadata rows still describe BO.ContextClass.Study.
    ''' </summary>
    Public Shared Function ExportQuestionnaireSet(ByVal questSet As BO.QuestionnaireSet, ByVal vars As Boolean, ByVal addVarIfProxy As Boolean, _
                                                  ByVal addVarInstructions As Boolean, ByVal addVarNotes As Boolean, ByVal addVarGoTo As Boolean, _
                                                  ByVal addVarInitValue As Boolean, ByVal addVarIdTypeLengthLabelVvNMno As Boolean, _
                                                  ByVal addVarLegalValues As Boolean) As System.Xml.XmlDocument
        Dim rootElement As System.Xml.XmlElement = CreateSheet(questSet.Name)
        withVariables = vars
        StudyXmlExporter.addVarIfProxy = addVarIfProxy
        StudyXmlExporter.addVarInstructions = addVarInstructions
        StudyXmlExporter.addVarNotes = addVarNotes
        StudyXmlExporter.addVarGoTo = addVarGoTo
        StudyXmlExporter.addVarInitValue = addVarInitValue
        StudyXmlExporter.addVarIdTypeLengthLabelVvNMno = addVarIdTypeLengthLabelVvNMno
        StudyXmlExporter.addVarLegalValues = addVarLegalValues

        rootElement.AppendChild(ExploreQuestionnaireSet(questSet))
        rootElement.AppendChild(GetMetadataProperty())
        Return doc
    End Function
    ''' <summary>
    ''' Same steps as the set export, starting at a questionnaire heading of level 3 and descending
    ''' into its sections.
    ''' </summary>
    Public Shared Function ExportQuestionnaire(ByVal quest As BO.Questionnaire, ByVal vars As Boolean, ByVal addVarIfProxy As Boolean, _
                                               ByVal addVarInstructions As Boolean, ByVal addVarNotes As Boolean, ByVal addVarGoTo As Boolean, _
                                               ByVal addVarInitValue As Boolean, ByVal addVarIdTypeLengthLabelVvNMno As Boolean, _
                                               ByVal addVarLegalValues As Boolean) As System.Xml.XmlDocument
        Dim rootElement As System.Xml.XmlElement = CreateSheet(quest.Name)
        withVariables = vars
        StudyXmlExporter.addVarIfProxy = addVarIfProxy
        StudyXmlExporter.addVarInstructions = addVarInstructions
        StudyXmlExporter.addVarNotes = addVarNotes
        StudyXmlExporter.addVarGoTo = addVarGoTo
        StudyXmlExporter.addVarInitValue = addVarInitValue
        StudyXmlExporter.addVarIdTypeLengthLabelVvNMno = addVarIdTypeLengthLabelVvNMno
        StudyXmlExporter.addVarLegalValues = addVarLegalValues

        rootElement.AppendChild(ExploreQuestionnaire(quest))
        rootElement.AppendChild(GetMetadataProperty())
        Return doc
    End Function
    ''' <summary>
    ''' Rows start at the section's level-4 heading, and the section's items still get one extra
    ''' indent from ExploreSectionItems.
    ''' </summary>
    Public Shared Function ExportSection(ByVal Sec As BO.Section, ByVal vars As Boolean, ByVal addVarIfProxy As Boolean, _
                                         ByVal addVarInstructions As Boolean, ByVal addVarNotes As Boolean, ByVal addVarGoTo As Boolean, _
                                         ByVal addVarInitValue As Boolean, ByVal addVarIdTypeLengthLabelVvNMno As Boolean, _
                                         ByVal addVarLegalValues As Boolean) As System.Xml.XmlDocument
        Dim rootElement As System.Xml.XmlElement = CreateSheet(Sec.Name)
        withVariables = vars
        StudyXmlExporter.addVarIfProxy = addVarIfProxy
        StudyXmlExporter.addVarInstructions = addVarInstructions
        StudyXmlExporter.addVarNotes = addVarNotes
        StudyXmlExporter.addVarGoTo = addVarGoTo
        StudyXmlExporter.addVarInitValue = addVarInitValue
        StudyXmlExporter.addVarIdTypeLengthLabelVvNMno = addVarIdTypeLengthLabelVvNMno
        StudyXmlExporter.addVarLegalValues = addVarLegalValues

        rootElement.AppendChild(ExploreSection(Sec))
        rootElement.AppendChild(GetMetadataProperty())
        Return doc
    End Function
    ''' <summary>
    ''' Picks the explorer by the item's exact runtime type. An item whose type is none of Question,
    ''' Information or CheckPoint, including a type derived from one of them, leaves only the
    ''' metadata block in the content element.
    ''' </summary>
    Public Shared Function ExportSectionItem(ByVal sectionItem As BO.SectionItem, ByVal vars As Boolean, ByVal addVarIfProxy As Boolean, _
                                             ByVal addVarInstructions As Boolean, ByVal addVarNotes As Boolean, ByVal addVarGoTo As Boolean, _
                                             ByVal addVarInitValue As Boolean, ByVal addVarIdTypeLengthLabelVvNMno As Boolean, _
                                             ByVal addVarLegalValues As Boolean) As System.Xml.XmlDocument
        withVariables = vars
        StudyXmlExporter.addVarIfProxy = addVarIfProxy
        StudyXmlExporter.addVarInstructions = addVarInstructions
        StudyXmlExporter.addVarNotes = addVarNotes
        StudyXmlExporter.addVarGoTo = addVarGoTo
        StudyXmlExporter.addVarInitValue = addVarInitValue
        StudyXmlExporter.addVarIdTypeLengthLabelVvNMno = addVarIdTypeLengthLabelVvNMno
        StudyXmlExporter.addVarLegalValues = addVarLegalValues

        doc = New System.Xml.XmlDocument
        Dim rootElement As System.Xml.XmlElement = CreateSheet(sectionItem.Name)
        ' GetType().Equals tests exact type equality, unlike TypeOf ... Is, so the three tests
        ' exclude one another and at most one explorer runs.
        If sectionItem.GetType().Equals(GetType(BO.Question)) Then
            rootElement.AppendChild(ExploreQuestion(DirectCast(sectionItem, BO.Question)))
        End If
        If sectionItem.GetType().Equals(GetType(BO.Information)) Then
            rootElement.AppendChild(ExploreInformation(DirectCast(sectionItem, BO.Information)))
        End If
        If sectionItem.GetType().Equals(GetType(BO.CheckPoint)) Then
            rootElement.AppendChild(ExploreCheckpoint(DirectCast(sectionItem, BO.CheckPoint)))
        End If
        rootElement.AppendChild(GetMetadataProperty())
        Return doc
    End Function

    ''' <summary>
    ''' Builds the fixed skeleton: a root with head and body, a name element and three fixed
    ''' elements inside head, and the content element inside body, which is returned for callers to
    ''' fill. It also replaces doc and legalValuesTables, so nothing from a previous export carries
    ''' over.
    ''' </summary>
    Private Shared Function CreateSheet(ByVal name As String) As System.Xml.XmlElement
        doc = New System.Xml.XmlDocument

        legalValuesTables = New List(Of BO.LegalValuesTable)
        Dim rootNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10702))
        Dim nameNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10714))
        Dim headFirstNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(9782))
        Dim bodyNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10728))
        Dim headNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10740))
        Dim headSecondNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10752))
        Dim contentNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10764))
        Dim headThirdNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(10774))
        ' Append order sets document order: head comes before body in the root, and the name
        ' element comes before the three fixed head elements.
        doc.AppendChild(rootNode)
        rootNode.AppendChild(headNode)
        rootNode.AppendChild(bodyNode)
        nameNode.InnerText = name
        headNode.AppendChild(nameNode)

        ' The attr variable is reused, but each CreateAttribute returns a new attribute, so
        ' reassigning it leaves the ones already appended unchanged. This name key is also used
        ' for an attribute on the third head element and for the kind attribute in CreateCell.
        Dim attr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(10790))
        attr.Value = ResourceLookup.Strings.nLA(10802)
        headFirstNode.Attributes.Append(attr)
        headFirstNode.InnerText = ResourceLookup.Strings.nLA(10822)

        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11032))
        attr.Value = ResourceLookup.Strings.nLA(11056)
        headSecondNode.Attributes.Append(attr)
        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11084))
        attr.Value = ResourceLookup.Strings.nLA(11102)
        headSecondNode.Attributes.Append(attr)

        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(10790))
        attr.Value = ResourceLookup.Strings.nLA(11154)
        headThirdNode.Attributes.Append(attr)
        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11188))
        attr.Value = ResourceLookup.Strings.nLA(11208)
        headThirdNode.Attributes.Append(attr)
        ' Four resource strings, each followed by Environment.NewLine, so the text also ends with
        ' a line break.
        headThirdNode.InnerText = ResourceLookup.Strings.nLA(11232) & System.Environment.NewLine & _
                                  ResourceLookup.Strings.nLA(11288) & System.Environment.NewLine & _
                                  ResourceLookup.Strings.nLA(11294) & System.Environment.NewLine & _
                                  ResourceLookup.Strings.nLA(11348) & System.Environment.NewLine

        headNode.AppendChild(headFirstNode)
        headNode.AppendChild(headSecondNode)
        headNode.AppendChild(headThirdNode)

        ' The root gets three attributes, and the second and third take their values from the same
        ' resource key.
        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11354))
        attr.Value = ResourceLookup.Strings.nLA(11368)
        rootNode.Attributes.Append(attr)
        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11428))
        attr.Value = ResourceLookup.Strings.nLA(11440)
        rootNode.Attributes.Append(attr)
        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(11448))
        attr.Value = ResourceLookup.Strings.nLA(11440)
        rootNode.Attributes.Append(attr)

        attr = doc.CreateAttribute(ResourceLookup.Strings.nLA(9782))
        attr.Value = ResourceLookup.Strings.nLA(11468)
        contentNode.Attributes.Append(attr)
        ' The content element is still empty here; each Export function appends the explored tree
        ' to it and then the metadata block.
        bodyNode.AppendChild(contentNode)
        ' Resets indentation so that unbalanced IncreaseIndent/DecreaseIndent calls in one export
        ' cannot shift the next one.
        TAB = New System.Text.StringBuilder("")
        Return contentNode
    End Function

    ''' <summary>
    ''' Returns one element holding an empty element, a separator, a level-3 heading and a table of
    ''' four name/value rows. If any legal values tables were collected, a second part lists each of
    ''' them. The study version and modification-time rows come from BO.ContextClass.Study rather
    ''' than from the exported object, so that context study must be set for an export at any level.
    ''' </summary>
    Private Shared Function GetMetadataProperty() As System.Xml.XmlElement
        Dim rowTable As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim row As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
        Dim nameCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
        Dim valueCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
        Dim infoTable As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11594))
        Dim separator As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11608))
        Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        rowTable.AppendChild(emptyCell)
        rowTable.AppendChild(separator)
        ' Level 3 gives a font size of 4 in CreateFirstHead (7 minus 3).
        rowTable.AppendChild(CreateFirstHead(3, ResourceLookup.Strings.nLA(11624)))

        nameCell.InnerText = ResourceLookup.Strings.nLA(11670)
        ' My.Application.Info.Version is the version of the running application's assembly,
        ' written in its dotted form.
        valueCell.InnerText = My.Application.Info.Version.ToString()
        row.AppendChild(nameCell)
        row.AppendChild(valueCell)
        infoTable.AppendChild(row)

        ' Each row needs new elements. AppendChild on a node that already sits in the tree moves
        ' it rather than copying it, so reusing the previous cells would empty the earlier row.
        nameCell = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
        valueCell = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
        row = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
        nameCell.InnerText = ResourceLookup.Strings.nLA(11710)
        valueCell.InnerText = BO.ContextClass.Study.Version
        row.AppendChild(nameCell)
        row.AppendChild(valueCell)
        infoTable.AppendChild(row)

        nameCell = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
        valueCell = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
        row = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
        nameCell.InnerText = ResourceLookup.Strings.nLA(11744)
        ' The modification time and the export time below use the same resource format string, so
        ' they read alike; DateTime.Now gives local time.
        valueCell.InnerText = BO.ContextClass.Study.lastModification.ToString(ResourceLookup.Strings.nLA(11800))
        row.AppendChild(nameCell)
        row.AppendChild(valueCell)
        infoTable.AppendChild(row)

        nameCell = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
        valueCell = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
        row = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
        nameCell.InnerText = ResourceLookup.Strings.nLA(11838)
        valueCell.InnerText = DateTime.Now.ToString(ResourceLookup.Strings.nLA(11800))
        row.AppendChild(nameCell)
        row.AppendChild(valueCell)
        infoTable.AppendChild(row)
        rowTable.AppendChild(infoTable)

        ' legalValuesTables gains entries only in one ScreenTemplate case of ExploreVariable, and
        ' only for visible questions whose table name resolves, so many exports skip this part.
        If legalValuesTables.Count > 0 Then
            separator = doc.CreateElement(ResourceLookup.Strings.nLA(11608))
            emptyCell = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
            rowTable.AppendChild(emptyCell)
            rowTable.AppendChild(separator)
            ' Two more empty elements are added, then a level-1 heading (font size 6) for the
            ' legal values part.
            rowTable.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
            rowTable.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
            rowTable.AppendChild(CreateFirstHead(1, ResourceLookup.Strings.nLA(11876)))
            ' Sorts the shared list in place with CompareTablesByName. List.Sort is not stable, so
            ' tables whose ToString results compare equal may appear in any order.
            legalValuesTables.Sort(AddressOf CompareTablesByName)
            For Each legalValTable As BO.LegalValuesTable In legalValuesTables
                Dim valuesTable As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11594))
                Dim tableAttr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11916))
                Dim valuesRow As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
                Dim headCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
                ' Each table's values are listed by Text here, while the select built in
                ' ExploreVariable keeps the table's own order.
                Dim legalValues As List(Of BO.LegalValueItem) = GetSortedLegalValues(legalValTable, AddressOf CompareItemsByText)
                tableAttr.Value = ResourceLookup.Strings.nLA(11932)
                valuesTable.Attributes.Append(tableAttr)
                rowTable.AppendChild(CreateFirstHead(3, legalValTable.Name))
                ' The header row holds two cells with fixed resource text. It is written even when
                ' every value is hidden and skipped, which leaves a table with only this row.
                headCell.InnerText = ResourceLookup.Strings.nLA(11938)
                valuesRow.AppendChild(headCell)
                headCell = doc.CreateElement(ResourceLookup.Strings.nLA(11578))
                headCell.InnerText = ResourceLookup.Strings.nLA(11950)
                valuesRow.AppendChild(headCell)
                valuesTable.AppendChild(valuesRow)
                For Each legalValue As BO.LegalValueItem In legalValues
                    ' Hidden values appear only when addVarLegalValues is set, the same filter
                    ' used when the per-question lists were built.
                    If addVarLegalValues OrElse Not legalValue.Hidden Then
                        valuesRow = doc.CreateElement(ResourceLookup.Strings.nLA(11570))
                        Dim textCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
                        Dim codeCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11586))
                        ' Each data row has the same two-cell layout as the header row, with the
                        ' text cell first and the value cell second.
                        textCell.InnerText = legalValue.Text
                        codeCell.InnerText = legalValue.Value.ToString()
                        valuesRow.AppendChild(textCell)
                        valuesRow.AppendChild(codeCell)
                        valuesTable.AppendChild(valuesRow)
                    End If
                Next
                rowTable.AppendChild(valuesTable)
            Next
        End If
        Return rowTable
    End Function
#End Region

#Region "Builder"
    ''' <summary>
    ''' Copies the items into a new list before sorting, so the table's own LegalValues order is not
    ''' changed. An empty table yields an empty list, and items that compare equal may end up in any
    ''' order because List.Sort is not stable.
    ''' </summary>
    Private Shared Function GetSortedLegalValues(ByVal legalValTable As BO.LegalValuesTable, ByVal sort As Comparison(Of BO.LegalValueItem)) As List(Of BO.LegalValueItem)
        Dim legalValuesSingleTab As List(Of BO.LegalValueItem) = New List(Of BO.LegalValueItem)
        For Each legalvalue As BO.LegalValueItem In legalValTable.LegalValues
            legalValuesSingleTab.Add(legalvalue)
        Next
        legalValuesSingleTab.Sort(sort)
        Return legalValuesSingleTab
    End Function

    ''' <summary>
    ''' Each name becomes three nodes: an indent cell at the current depth, the formatted name and
    ''' an empty element. IncreaseIndent runs first, so the names sit one level deeper than the
    ''' caller's heading.
    ''' </summary>
    Private Shared Function CreateHead(ByVal variables As List(Of BO.Variable)) As System.Xml.XmlElement
        ' Example: at depth 1 with variables A and B, IncreaseIndent makes the depth 2. The six
        ' nodes appended are indent(2), formatted A, empty, indent(2), formatted B and empty, and
        ' DecreaseIndent then returns the depth to 1. An empty list gives an element with no
        ' children and leaves the depth unchanged.
        Dim secHead As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        IncreaseIndent()
        For Each variable As BO.Variable In variables
            Dim head As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
            Dim cellVariableValue As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
            cellVariableValue.InnerText = String.Format(ResourceLookup.Strings.nLA(11964), variable.VariableName)
            secHead.AppendChild(CreateIndentCell())
            secHead.AppendChild(cellVariableValue)
            secHead.AppendChild(head)
        Next
        DecreaseIndent()
        Return secHead
    End Function

    ''' <summary>
    ''' Same layout as the Variable overload, but each string is formatted directly. It receives the
    ''' three logic lists, and For Each over a list that is still Nothing throws
    ''' NullReferenceException, so InitializeHeaders must have run first.
    ''' </summary>
    Private Shared Function CreateHead(ByVal variables As List(Of String)) As System.Xml.XmlElement
        Dim secHead As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        IncreaseIndent()
        For Each variable As String In variables
            Dim head As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
            Dim cellVariableValue As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
            cellVariableValue.InnerText = String.Format(ResourceLookup.Strings.nLA(11964), variable)
            secHead.AppendChild(CreateIndentCell())
            secHead.AppendChild(cellVariableValue)
            secHead.AppendChild(head)
        Next
        DecreaseIndent()
        Return secHead
    End Function

    ''' <summary>
    ''' A study row holds an indent cell and a level-1 heading (font size 6), then each set's
    ''' element followed by an empty element. The sets are built one level deeper than the study
    ''' heading.
    ''' </summary>
    Private Shared Function ExploreStudy(ByVal study As BO.Study) As System.Xml.XmlElement
        Dim rowTableHead As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        ' The id is the GUID text with every occurrence of the nLA(12006) string removed, placed
        ' into a resource format. Every explorer builds its id attribute this way, so ids follow
        ' the objects' GUIDs; Guid.ToString() gives the default hyphenated 36-character form.
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), study.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableHead.Attributes.Append(attrID)
        rowTableHead.AppendChild(CreateIndentCell())
        rowTableHead.AppendChild(CreateFirstHead(1, study.Name))
        IncreaseIndent()
        For Each questionnaireSet As BO.QuestionnaireSet In study.QuestionnarieSets
            Dim cellVariables As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
            rowTableHead.AppendChild(ExploreQuestionnaireSet(questionnaireSet))
            rowTableHead.AppendChild(cellVariables)
        Next
        DecreaseIndent()
        Return rowTableHead
    End Function

    Private Shared Function ExploreQuestionnaireSet(ByVal questionnaireSet As BO.QuestionnaireSet) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), questionnaireSet.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        rowTableVars.AppendChild(CreateFirstHead(2, questionnaireSet.Name))
        ' And does not short-circuit, so Variables.Count is read even when HasVariables or
        ' withVariables is False. Variables must therefore not be Nothing for any set.
        Dim hasVariables As Boolean = questionnaireSet.HasVariables And withVariables And questionnaireSet.Variables.Count > 0
        If hasVariables Then
            ' Example: with the set heading at depth d, the subheading's indent cell is taken at
            ' d+1. CreateHead writes the names at d+2 and returns the depth to d+1, and
            ' DecreaseIndent then restores d.
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(3, ResourceLookup.Strings.nLA(12012)))
            rowTableVars.AppendChild(CreateHead(questionnaireSet.Variables))
            DecreaseIndent()
        End If
        If addVarGoTo Then
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(3, ResourceLookup.Strings.nLA(12052)))
            rowTableVars.AppendChild(CreateHead(CheckpointLogic))
            DecreaseIndent()
        End If
        ' The indent cell above was taken before this IncreaseIndent. The set heading therefore
        ' stays at the set's depth while its questionnaires go one level deeper.
        IncreaseIndent()
        For Each questionnaire As BO.Questionnaire In questionnaireSet.Questionnaires
            ' Each questionnaire is preceded by a separator element built from the same key as the
            ' separator in the metadata block.
            Dim cellVar As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11608))
            rowTableVars.AppendChild(cellVar)
            rowTableVars.AppendChild(ExploreQuestionnaire(questionnaire))
        Next
        DecreaseIndent()
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Questionnaire headings are level 3 (font size 4) and their subheadings level 4 (font size
    ''' 3); the go-to subheading lists RefLogic.
    ''' </summary>
    Private Shared Function ExploreQuestionnaire(ByVal questionnaire As BO.Questionnaire) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), questionnaire.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        rowTableVars.AppendChild(CreateFirstHead(3, questionnaire.Name))
        ' As in the set explorer, And evaluates Variables.Count in every case.
        If questionnaire.HasVariables And withVariables And questionnaire.Variables.Count > 0 Then
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(4, ResourceLookup.Strings.nLA(12012)))
            rowTableVars.AppendChild(CreateHead(questionnaire.Variables))
            DecreaseIndent()
        End If
        If addVarGoTo Then
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(4, ResourceLookup.Strings.nLA(12052)))
            rowTableVars.AppendChild(CreateHead(RefLogic))
            DecreaseIndent()
        End If
        ' Sections go one level below the questionnaire heading, and each section's items go one
        ' level further inside ExploreSectionItems.
        IncreaseIndent()
        For Each section As BO.Section In questionnaire.Sections
            rowTableVars.AppendChild(ExploreSection(section))
        Next
        DecreaseIndent()
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Section headings are level 4 (font size 3) with level-5 subheadings (font size 2), and the
    ''' go-to subheading lists Namelogic. The page break is appended after the items, so it ends
    ''' each section's block.
    ''' </summary>
    Private Shared Function ExploreSection(ByVal section As BO.Section) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim pageBreak As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12072))
        Dim pageBreakAttr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(9782))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), section.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        rowTableVars.AppendChild(CreateFirstHead(4, section.Name))
        If section.HasVariables And withVariables And section.Variables.Count > 0 Then
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(5, ResourceLookup.Strings.nLA(12012)))
            rowTableVars.AppendChild(CreateHead(section.Variables))
            DecreaseIndent()
        End If
        If addVarGoTo Then
            IncreaseIndent()
            rowTableVars.AppendChild(CreateIndentCell())
            rowTableVars.AppendChild(CreateFirstHead(5, ResourceLookup.Strings.nLA(12052)))
            rowTableVars.AppendChild(CreateHead(Namelogic))
            DecreaseIndent()
        End If
        ' ExploreSectionItems adds its own indent level, so no IncreaseIndent is needed here.
        rowTableVars.AppendChild(ExploreSectionItems(section.SectionItems))
        If addVarIdTypeLengthLabelVvNMno Then
            ' The page-break attribute name uses the same resource key as the attribute set on the
            ' content element in CreateSheet.
            pageBreakAttr.Value = ResourceLookup.Strings.nLA(12078)
            pageBreak.Attributes.Append(pageBreakAttr)
            rowTableVars.AppendChild(pageBreak)
        End If
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Wraps all items of a list one level deeper than the caller. It is called from ExploreSection
    ''' and, for nested items, from ExploreCheckpoint, so each nested checkpoint adds one more
    ''' indent.
    ''' </summary>
    Private Shared Function ExploreSectionItems(ByVal sectionItems As List(Of BO.SectionItem)) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        IncreaseIndent()
        For Each sectionItem As BO.SectionItem In sectionItems
            ' The three type tests are exact, so each item matches at most one line and the items
            ' keep their list order in the output. An item of any other type is skipped with no
            ' output.
            If sectionItem.GetType().Equals(GetType(BO.Information)) Then rowTableVars.AppendChild(ExploreInformation(DirectCast(sectionItem, BO.Information)))
            If sectionItem.GetType().Equals(GetType(BO.Question)) Then rowTableVars.AppendChild(ExploreQuestion(DirectCast(sectionItem, BO.Question)))
            If sectionItem.GetType().Equals(GetType(BO.CheckPoint)) Then rowTableVars.AppendChild(ExploreCheckpoint(DirectCast(sectionItem, BO.CheckPoint)))
        Next
        DecreaseIndent()
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Row layout: indent cell, optional path cell, number with encoded text, then an empty element
    ''' that ends the row.
    ''' </summary>
    Private Shared Function ExploreInformation(ByVal information As BO.Information) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim pathCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim textCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12132))
        Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), information.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        ' Because the path cell appears only with addVarInitValue, every later cell of the row
        ' shifts by one position depending on the flag.
        If addVarInitValue Then
            pathCell.AppendChild(CreateTextNode(GetItemPath(information)))
            rowTableVars.AppendChild(pathCell)
        End If
        ' The text is HTML-encoded here, and InnerText escapes it again on output. For example,
        ' "a&b" is stored as "a&amp;b" and serialized as "a&amp;amp;b".
        textCell.InnerText = String.Format(ResourceLookup.Strings.nLA(12138), information.Number, EncodeHtml(information.MainText))
        rowTableVars.AppendChild(textCell)
        rowTableVars.AppendChild(emptyCell)
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Row layout: indent cell, optional path cell, a text cell with number, group text and main
    ''' text, an optional variable-name cell and an empty element. Visible questions then add the
    ''' details from ExploreVariable and a second empty element.
    ''' </summary>
    Private Shared Function ExploreQuestion(ByVal question As BO.Question) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim pathCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim textCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12132))
        Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        Dim variableCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), question.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        If addVarInitValue Then
            pathCell.AppendChild(CreateTextNode(GetItemPath(question)))
            rowTableVars.AppendChild(pathCell)
        End If
        textCell.InnerText = String.Format(ResourceLookup.Strings.nLA(12158), question.Number, EncodeHtml(question.GroupText), EncodeHtml(question.MainText))
        rowTableVars.AppendChild(textCell)
        ' And and AndAlso share precedence and group left to right, so the flag, the null check
        ' and ScreenTemplate.ToLower() are all evaluated, and ScreenTemplate must not be Nothing.
        ' Trim runs only when those three are True. Example: a VariableName of three spaces passes
        ' IsNullOrEmpty but is empty after Trim, so no variable cell is written.
        If addVarIfProxy And Not String.IsNullOrEmpty(question.VariableName) And question.ScreenTemplate.ToLower() <> ResourceLookup.Strings.nLA(5286) _
            AndAlso Not String.IsNullOrEmpty(question.VariableName.Trim()) Then
            variableCell.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12188), question.VariableName)))
            rowTableVars.AppendChild(variableCell)
        End If
        rowTableVars.AppendChild(emptyCell)
        ' ExploreVariable always returns an element, possibly with no children, so every visible
        ' question gets the details element and the second empty element.
        If question.Visible Then
            Dim variableDetails As System.Xml.XmlElement = ExploreVariable(question)
            If variableDetails IsNot Nothing Then
                rowTableVars.AppendChild(variableDetails)
                emptyCell = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
                rowTableVars.AppendChild(emptyCell)
            End If
        End If
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Row layout: indent cell, optional path cell, number with encoded text, an optional condition
    ''' cell and an empty element. A final cell holds the checkpoint's own items built by
    ''' ExploreSectionItems, which recurses for nested checkpoints.
    ''' </summary>
    Private Shared Function ExploreCheckpoint(ByVal checkpoint As BO.CheckPoint) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim pathCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim textCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12132))
        Dim itemsCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim conditionCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        Dim attrID As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrID.Value = String.Format(ResourceLookup.Strings.nLA(11986), checkpoint.Guid.ToString().Replace(ResourceLookup.Strings.nLA(12006), ""))
        rowTableVars.Attributes.Append(attrID)
        rowTableVars.AppendChild(CreateIndentCell())
        If addVarInitValue Then
            pathCell.AppendChild(CreateTextNode(GetItemPath(checkpoint)))
            rowTableVars.AppendChild(pathCell)
        End If
        textCell.InnerText = String.Format(ResourceLookup.Strings.nLA(12138), checkpoint.Number, EncodeHtml(checkpoint.MainText))
        rowTableVars.AppendChild(textCell)
        ' The left part uses And and so evaluates both operands, but AndAlso skips the Replace
        ' call when Condition is Nothing or empty. Example: a Condition made only of the removed
        ' resource text and spaces is empty after Replace and Trim, so no condition cell is
        ' written.
        If addVarNotes And Not String.IsNullOrEmpty(checkpoint.Condition) AndAlso Not String.IsNullOrEmpty(checkpoint.Condition.Replace(ResourceLookup.Strings.nLA(12202), "").Trim()) Then
            Dim condition As String = String.Format(ResourceLookup.Strings.nLA(12208), checkpoint.Condition.Replace(ResourceLookup.Strings.nLA(12202), "").Trim())
            ' When BranchIf is False, a fixed resource suffix is added after the formatted
            ' condition.
            If Not checkpoint.BranchIf Then condition &= ResourceLookup.Strings.nLA(12224)
            conditionCell.AppendChild(CreateTextNode(condition))
            rowTableVars.AppendChild(conditionCell)
        End If
        rowTableVars.AppendChild(emptyCell)
        ' The nested items cell is appended after the empty element, so a checkpoint's children
        ' follow its own row content.
        itemsCell.AppendChild(ExploreSectionItems(checkpoint.SectionItems))
        rowTableVars.AppendChild(itemsCell)
        Return rowTableVars
    End Function

    ''' <summary>
    ''' Chooses the output by matching ScreenTemplate exactly against resource strings, and the
    ''' first matching Case wins. A template that matches no Case, like the two Cases with empty
    ''' bodies, adds nothing. All details sit one indent level below the question row, and
    ''' DecreaseIndent restores the depth at the end.
    ''' </summary>
    Private Shared Function ExploreVariable(ByVal question As BO.Question) As System.Xml.XmlElement
        Dim rowTableVars As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim legalValTable As BO.LegalValuesTable
        IncreaseIndent()
        Select Case question.ScreenTemplate
            Case ResourceLookup.Strings.nLA(12246)
                rowTableVars.AppendChild(CreateIndentCell())
                ' Same cell kind as NewParagraph, but with span "10" instead of "20".
                rowTableVars.AppendChild(CreateCell(ResourceLookup.Strings.nLA(9770), "", "", "", "10"))
            Case ResourceLookup.Strings.nLA(11938)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(3400)
                ' Without addVarIfProxy this template writes nothing. With it, seven lines follow,
                ' each made of an indent cell, the VariableName placed in its own resource format,
                ' and an empty element.
                If addVarIfProxy Then
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12456), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12482), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12508), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12528), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12548), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12570), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                    rowTableVars.AppendChild(CreateIndentCell())
                    rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12592), question.VariableName)))
                    rowTableVars.AppendChild(doc.CreateElement(ResourceLookup.Strings.nLA(11616)))
                End If
            Case ResourceLookup.Strings.nLA(12296)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(12418)
            Case ResourceLookup.Strings.nLA(12362)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(12276)
                rowTableVars.AppendChild(CreateIndentCell())
                ' A fixed element of 5 rows and 50 columns whose text is a resource string.
                Dim textArea As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12612))
                Dim rowsAttr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12632))
                Dim colsAttr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12644))
                rowsAttr.Value = "5"
                colsAttr.Value = "50"
                textArea.Attributes.Append(rowsAttr)
                textArea.Attributes.Append(colsAttr)
                textArea.InnerText = ResourceLookup.Strings.nLA(3294)
                rowTableVars.AppendChild(textArea)
            Case ResourceLookup.Strings.nLA(12314)
                rowTableVars.AppendChild(CreateIndentCell())
                ' Only this template adds tables to legalValuesTables, so only its tables reach
                ' the metadata list. When the name does not resolve, only the indent cell is
                ' written and the select element is dropped.
                legalValTable = BO.Study.GetLegalValuesByName(question.LegalValueTable)
                Dim selectNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12656))
                Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
                If legalValTable IsNot Nothing Then
                    ' List.Contains keeps a table from being added twice when several questions
                    ' use it.
                    If Not legalValuesTables.Contains(legalValTable) Then legalValuesTables.Add(legalValTable)
                    ' The first option carries a fixed resource value and the encoded table name,
                    ' ahead of every legal value.
                    Dim optionNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12672))
                    Dim optionValue As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12688))
                    optionValue.Value = ResourceLookup.Strings.nLA(12702)
                    optionNode.InnerText = EncodeHtml(legalValTable.Name)
                    optionNode.Attributes.Append(optionValue)
                    selectNode.AppendChild(optionNode)
                    ' Options keep the table's own order; only the metadata copy is sorted by
                    ' text.
                    For Each legalValue As BO.LegalValueItem In legalValTable.LegalValues
                        If addVarLegalValues OrElse Not legalValue.Hidden Then
                            optionNode = doc.CreateElement(ResourceLookup.Strings.nLA(12672))
                            optionValue = doc.CreateAttribute(ResourceLookup.Strings.nLA(12688))
                            optionValue.Value = legalValue.Value.ToString()
                            If addVarInstructions Then
                                ' With addVarInstructions, the option text combines the item's
                                ' text and value in one resource format; otherwise it is the text
                                ' alone.
                                optionNode.InnerText = EncodeHtml(String.Format(ResourceLookup.Strings.nLA(12710), legalValue.Text, legalValue.Value.ToString()))
                            Else
                                optionNode.InnerText = EncodeHtml(legalValue.Text)
                            End If
                            optionNode.Attributes.Append(optionValue)
                            selectNode.AppendChild(optionNode)
                        End If
                    Next
                    rowTableVars.AppendChild(selectNode)
                    rowTableVars.AppendChild(emptyCell)
                End If
            Case ResourceLookup.Strings.nLA(12406)
            Case ResourceLookup.Strings.nLA(12374)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(3300)
                ' Unlike the select template, this one writes no leading indent cell and does not
                ' record the table, so the table is absent from the metadata list. Each shown
                ' value gets its own row: indent cell, a cell whose value is ShortName, the
                ' encoded label, an optional text node with VariableName and ShortName, and an
                ' empty element. ShortName must not be Nothing.
                legalValTable = BO.Study.GetLegalValuesByName(question.LegalValueTable)
                If legalValTable IsNot Nothing Then
                    For Each legalValue As BO.LegalValueItem In legalValTable.LegalValues
                        If addVarLegalValues OrElse Not legalValue.Hidden Then
                            Dim labelCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
                            Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
                            labelCell.InnerText = EncodeHtml(legalValue.Text)
                            rowTableVars.AppendChild(CreateIndentCell())
                            rowTableVars.AppendChild(CreateCell(ResourceLookup.Strings.nLA(5286), "", "", legalValue.ShortName.ToString(), ""))
                            rowTableVars.AppendChild(labelCell)
                            If addVarIfProxy Then rowTableVars.AppendChild(CreateTextNode(String.Format(ResourceLookup.Strings.nLA(12756), question.VariableName, legalValue.ShortName.ToString())))
                            rowTableVars.AppendChild(emptyCell)
                        End If
                    Next
                End If
            Case ResourceLookup.Strings.nLA(3440)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(12334)
                ' Rows match the previous list, but the cell uses another kind, the encoded table
                ' name as title and Value as value. With addVarInstructions, a text node with a
                ' resource prefix and the Value follows the label. This template also leaves
                ' legalValuesTables unchanged.
                legalValTable = BO.Study.GetLegalValuesByName(question.LegalValueTable)
                If legalValTable IsNot Nothing Then
                    For Each legalValue As BO.LegalValueItem In legalValTable.LegalValues
                        If addVarLegalValues OrElse Not legalValue.Hidden Then
                            Dim labelCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
                            Dim emptyCell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
                            labelCell.InnerText = EncodeHtml(legalValue.Text)
                            rowTableVars.AppendChild(CreateIndentCell())
                            rowTableVars.AppendChild(CreateCell(ResourceLookup.Strings.nLA(12732), "", EncodeHtml(legalValTable.Name), legalValue.Value.ToString(), ""))
                            rowTableVars.AppendChild(labelCell)
                            If addVarInstructions Then rowTableVars.AppendChild(CreateTextNode(ResourceLookup.Strings.nLA(12746) & legalValue.Value.ToString()))
                            rowTableVars.AppendChild(emptyCell)
                        End If
                    Next
                End If
            Case ResourceLookup.Strings.nLA(3652)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
            Case ResourceLookup.Strings.nLA(12394)
                rowTableVars.AppendChild(CreateIndentCell())
                rowTableVars.AppendChild(NewParagraph())
        End Select
        DecreaseIndent()
        Return rowTableVars
    End Function
#End Region

#Region "Utility class"
    ''' <summary>
    ''' Returns a cell of the same kind as the first template case in ExploreVariable, with span
    ''' "20" where that one has "10".
    ''' </summary>
    Private Shared Function NewParagraph() As System.Xml.XmlElement
        Return CreateCell(ResourceLookup.Strings.nLA(9770), "", "", "", "20")
    End Function

    ''' <summary>
    ''' Attributes are appended in the order kind, value, title, hRef, then span. The first four are
    ''' always present, even when empty. Span is added only when non-empty, so NewParagraph cells
    ''' carry it and the list cells do not. The hRef attribute uses the same name key as the id
    ''' attribute on Explore rows, and every caller shown passes an empty string for it.
    ''' </summary>
    Private Shared Function CreateCell(ByVal kind As String, ByVal hRef As String, ByVal title As String, ByVal value As String, Optional ByVal span As String = "") As System.Xml.XmlElement
        Dim cell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12778))
        Dim attrKind As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(10790))
        Dim attrSpan As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12792))
        Dim attrTitle As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12804))
        Dim attrValue As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12688))
        Dim attrHRef As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(11978))
        attrKind.Value = kind
        attrSpan.Value = span
        attrTitle.Value = title
        attrValue.Value = value
        attrHRef.Value = hRef
        cell.Attributes.Append(attrKind)
        cell.Attributes.Append(attrValue)
        cell.Attributes.Append(attrTitle)
        cell.Attributes.Append(attrHRef)
        If span <> "" Then cell.Attributes.Append(attrSpan)
        Return cell
    End Function

    ''' <summary>
    ''' Each call deepens indentation by one unit and must be paired with DecreaseIndent in the same
    ''' method. CreateIndentCell copies the depth at the moment it is called, so the order of calls
    ''' sets each cell's depth.
    ''' </summary>
    Private Shared Sub IncreaseIndent()
        TAB.Append(ResourceLookup.Strings.nLA(12816))
    End Sub
    Private Shared Sub DecreaseIndent()
        ' Removes exactly one unit's length, so a unit of any length is undone, and
        ' RemoveLastChars keeps the length from going below zero.
        RemoveLastChars(TAB, ResourceLookup.Strings.nLA(12816).Length)
    End Sub

    ''' <summary>
    ''' Every call creates a new element, so rows never share an indent cell. The text is the whole
    ''' TAB content at that moment, for example two units after two unmatched IncreaseIndent calls.
    ''' </summary>
    Private Shared Function CreateIndentCell() As System.Xml.XmlElement
        Dim cell As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        cell.InnerText = TAB.ToString()
        Return cell
    End Function

    ''' <summary>
    ''' Clamps at zero, so a DecreaseIndent with no matching IncreaseIndent empties the buffer
    ''' instead of throwing. With a 4-character unit, length 8 becomes 4 and length 3 becomes 0.
    ''' </summary>
    Private Shared Sub RemoveLastChars(ByRef SB As System.Text.StringBuilder, ByVal number As Integer)
        ' When the length equals number, the Else branch clears the builder, which gives the same
        ' result as removing the tail.
        If SB.Length > number Then
            SB.Remove(SB.Length - number, number)
        Else
            SB.Remove(0, SB.Length)
        End If
    End Sub
#End Region

#Region "Sorting"
    ''' <summary>
    ''' Compares the ToString results with String.CompareTo, which is culture-sensitive under the
    ''' current culture; both tables must be non-Nothing.
    ''' </summary>
    Public Shared Function CompareTablesByName(ByVal x As BO.LegalValuesTable, ByVal y As BO.LegalValuesTable) As Integer
        Return x.ToString().CompareTo(y.ToString())
    End Function
    ''' <summary>
    ''' Orders by Text with the culture-sensitive String.CompareTo; x.Text must not be Nothing, or
    ''' the call throws.
    ''' </summary>
    Public Shared Function CompareItemsByText(ByVal x As BO.LegalValueItem, ByVal y As BO.LegalValueItem) As Integer
        Return x.Text.CompareTo(y.Text)
    End Function
    ''' <summary>
    ''' Orders by Value through its own CompareTo, so the order follows the rules of Value's type.
    ''' </summary>
    Public Shared Function CompareItemsByValue(ByVal x As BO.LegalValueItem, ByVal y As BO.LegalValueItem) As Integer
        Return x.Value.CompareTo(y.Value)
    End Function
#End Region

#Region "Creation functions"
    ''' <summary>
    ''' HttpUtility.HtmlEncode replaces characters such as &lt;, &gt;, &amp; and quotes with
    ''' character references. Every explorer's text passes through it before InnerText, which
    ''' escapes the result again on output.
    ''' </summary>
    Private Shared Function EncodeHtml(ByVal text As String) As String
        Return System.Web.HttpUtility.HtmlEncode(text)
    End Function

    ''' <summary>
    ''' Example: status 1 gives font size 6 and status 5 gives 2; nothing clamps the value, so
    ''' status 7 would give 0. The returned cell holds the font element wrapping the encoded text,
    ''' followed by two empty elements.
    ''' </summary>
    Private Shared Function CreateFirstHead(ByVal status As Integer, ByVal text As String) As Object
        Dim secHead As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12132))
        Dim font As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12868))
        Dim fontSize As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12792))
        Dim emptyFirst As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        Dim emptySecond As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11616))
        Dim cellFirstRow As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(11558))
        Dim level As Integer = 7 - status
        fontSize.Value = level.ToString()
        font.Attributes.Append(fontSize)
        secHead.InnerText = EncodeHtml(text)
        font.AppendChild(secHead)
        cellFirstRow.AppendChild(font)
        cellFirstRow.AppendChild(emptyFirst)
        cellFirstRow.AppendChild(emptySecond)
        Return cellFirstRow
    End Function

    ''' <summary>
    ''' Each call builds a new wrapper with one fixed attribute around an inner element holding the
    ''' encoded text. The wrapper's name key is the same one used for the heading font element.
    ''' </summary>
    Private Shared Function CreateTextNode(ByVal text As String) As System.Xml.XmlElement
        Dim node As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12868))
        Dim textNode As System.Xml.XmlElement = doc.CreateElement(ResourceLookup.Strings.nLA(12880))
        Dim attr As System.Xml.XmlAttribute = doc.CreateAttribute(ResourceLookup.Strings.nLA(12894))
        attr.Value = ResourceLookup.Strings.nLA(12908)
        node.Attributes.Append(attr)
        textNode.InnerText = EncodeHtml(text)
        node.AppendChild(textNode)
        Return node
    End Function

    ''' <summary>
    ''' Climbs from the item's parent until it reaches a Study, prefixing the nLA(12006) separator
    ''' and the name of every Section, Questionnaire or QuestionnaireSet found. Parents of other
    ''' types are climbed through without adding anything. Every item needs a Study ancestor, since
    ''' reaching a Nothing parent makes parent.Parent throw.
    ''' </summary>
    Private Shared Function GetItemPath(ByVal item As BO.SectionItem) As String
        Dim parent As BO.GenericObject = item.Parent
        Dim path As String = ResourceLookup.Strings.nLA(3294)
        While Not TypeOf parent Is BO.Study
            If TypeOf parent Is BO.Section Or TypeOf parent Is BO.Questionnaire Or TypeOf parent Is BO.QuestionnaireSet Then
                ' Example: for an item in section S1 of questionnaire Q1 in set Z1, the path is
                ' sep+S1+start after S1 and sep+Q1+sep+S1+start after Q1. It becomes
                ' sep+Z1+sep+Q1+sep+S1+start after Z1, and the loop then meets the study.
                path = ResourceLookup.Strings.nLA(12006) & parent.Name & path
            End If
            parent = parent.Parent
        End While
        ' Substring(1) drops the leading character, which is the start of the outermost separator
        ' once any name has been added.
        Return path.Substring(1)
    End Function
#End Region

End Class
End Namespace
