''' <summary>
''' Behaves exactly as Connector; adds only an empty parameterless constructor.
''' </summary>
Public Class Trap
    Inherits Connector
    Public Sub New()
    End Sub
End Class
