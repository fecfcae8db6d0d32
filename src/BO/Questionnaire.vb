Namespace BO
<Serializable()>
Public Class Questionnaire
    Inherits GenericObject

    ''' <summary>
    ''' Sections is kept apart from the inherited SectionItems; SetParents in MainForm walks both
    ''' lists.
    ''' </summary>
    Public Property Sections As New List(Of Section)
    Public Property MultipleInstances As Boolean

    Public Overrides ReadOnly Property HasVariables As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
