''' <summary>
''' Behaves exactly as Reducer_Eccentric; adds only an empty parameterless constructor.
''' </summary>
Public Class Trap_Offset
    Inherits Reducer_Eccentric
    Public Sub New()
    End Sub
End Class
