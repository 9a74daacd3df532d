''' <summary>
''' A straight pipe: read, processed and written as a Gasket, under the type code "PI".
''' </summary>
Public Class Pipe
    Inherits Gasket
End Class

Public Class Coupling
    Inherits Pipe
End Class

Public Class Clamp
    Inherits Pipe
End Class
