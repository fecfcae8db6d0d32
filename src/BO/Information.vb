Namespace BO
''' <summary>
''' Adds nothing to SectionItem; its type alone marks the kind of item.
''' </summary>
<Serializable()>
Public Class Information
    Inherits SectionItem
End Class
End Namespace
