''' <summary>
''' A point x, y, z. It is a class, so objects that hold the same Position share it; Processed marks
''' a point that has already broken a pipe.
''' </summary>
Public Class Position
    Public x, y, z As Double
    Public Processed As Boolean = False
End Class
