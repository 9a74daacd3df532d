''' <summary>
''' Behaves exactly as Pipe; adds only an empty parameterless constructor.
''' </summary>
Public Class Union
    Inherits Pipe
    Public Sub New()
    End Sub
End Class
