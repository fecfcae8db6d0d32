Namespace BO
<Serializable()>
Public Class Section
    Inherits GenericObject

    Public Overrides ReadOnly Property HasVariables As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only Section and CheckPoint report section items; Section also reports variables.
    ''' </summary>
    Public Overrides ReadOnly Property HasSectionItems As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
