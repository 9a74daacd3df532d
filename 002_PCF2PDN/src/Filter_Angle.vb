''' <summary>
''' Adds no members, so Filter_Angle reuses Elbow's reading, processing and output unchanged,
''' including ComType "EL".
''' </summary>
Public Class Filter_Angle
    Inherits Elbow
End Class
