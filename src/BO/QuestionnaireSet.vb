Namespace BO
<Serializable()>
Public Class QuestionnaireSet
    Inherits GenericObject

    ''' <summary>
    ''' SetParents walks this list, making this set the parent of each questionnaire under it.
    ''' </summary>
    Public Property Questionnaires As New List(Of Questionnaire)

    Public Overrides ReadOnly Property HasVariables As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
