''' <summary>
''' Holds three public double components, x, y and z.
''' </summary>
Public Class Vector
    Public x, y, z As Double
End Class
