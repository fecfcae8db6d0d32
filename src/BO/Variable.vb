Namespace BO
''' <summary>
''' A value kept at set, questionnaire or section level. It holds a question's data, so that a
''' question can become a variable and a variable a question.
''' </summary>
<Serializable()>
Public Class Variable
    Inherits GenericObject

    Public Property VariableName As String
    Public Property VariableScope As VariableScopes
    ''' <summary>
    ''' These are the same defaults as Question's, so a fresh variable and a fresh question start
    ''' with equal data.
    ''' </summary>
    Public Property DataType As String = String.Empty
    Public Property ScreenTemplate As String = String.Empty
    Public Property LegalValueTable As String
    Public Property GroupText As String
    Public Property MainText As String
    Public Property AbsoluteMinimum As String
    Public Property AbsoluteMaximum As String
    Public Property Required As Boolean
    Public Property Visible As Boolean = True

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to read variables back.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies Name, DataTableName and the question's own data. Number, Parent and the item lists
    ''' are not carried, and the variable gets its own new Guid from the field initializer.
    ''' </summary>
    Public Sub New(ByVal question As Question)
        Name = question.Name
        DataTableName = question.DataTableName
        VariableName = question.VariableName
        VariableScope = question.VariableScope
        DataType = question.DataType
        ScreenTemplate = question.ScreenTemplate
        LegalValueTable = question.LegalValueTable
        GroupText = question.GroupText
        MainText = question.MainText
        AbsoluteMinimum = question.AbsoluteMinimum
        AbsoluteMaximum = question.AbsoluteMaximum
        Required = question.Required
        Visible = question.Visible
    End Sub

    ''' <summary>
    ''' The scope follows the type of the variable's owner.
    ''' </summary>
    Public Sub SetVariableScope(ByVal ownerType As Type)
        ' Only exact type matches count: a subclass or any other type leaves the scope as it was.
        ' For a new variable that is Section, the enum's first member.
        If ownerType.Equals(GetType(Section)) Then
            VariableScope = VariableScopes.Section
        ElseIf ownerType.Equals(GetType(Questionnaire)) Then
            VariableScope = VariableScopes.Instrument
        ElseIf ownerType.Equals(GetType(QuestionnaireSet)) Then
            VariableScope = VariableScopes.QuestionnaireSet
        End If
    End Sub

    Public Function ToQuestion() As Question
        Dim question As New Question With {.Name = Name, .DataTableName = DataTableName, .VariableName = VariableName,
            .VariableScope = VariableScope, .DataType = DataType, .ScreenTemplate = ScreenTemplate,
            .LegalValueTable = LegalValueTable, .GroupText = GroupText, .MainText = MainText,
            .AbsoluteMinimum = AbsoluteMinimum, .AbsoluteMaximum = AbsoluteMaximum, .Required = Required, .Visible = Visible}
        ' The question only takes the variable's parent; it is not added to that parent's
        ' SectionItems here, and its Number stays Nothing.
        question.SetParent(Parent)
        Return question
    End Function

    ''' <summary>
    ''' Shows the variable name, not Name: in the tests a variable named age shows as AGE.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return VariableName
    End Function
End Class
End Namespace
