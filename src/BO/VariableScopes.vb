Namespace BO
''' <summary>
''' As the first member, Section is the value an unset scope holds.
''' </summary>
Public Enum VariableScopes
    Section
    Instrument
    QuestionnaireSet
End Enum
End Namespace
