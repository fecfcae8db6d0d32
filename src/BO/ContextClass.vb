Namespace BO
''' <summary>
''' The study that is open, and the flags that tell the tree nodes how to serialize themselves.
''' </summary>
<Serializable()>
Public Class ContextClass
    Public Shared Study As Study
    Public Shared TrailSerialization As Boolean
    Public Shared RecursiveSerialization As Boolean
End Class
End Namespace
