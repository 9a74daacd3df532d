Namespace Utility
''' <summary>
''' Etype is a 16-bit code and pEtype is untyped, so callers must cast it.
''' </summary>
Public Class Element
    Public pEtype As Object        ' Pointer to array of element type/index
    Public Etype As Int16
End Class
End Namespace
