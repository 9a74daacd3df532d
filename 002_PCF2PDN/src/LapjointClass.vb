''' <summary>
''' Both lap-joint parts, ring and stub end, are treated exactly as flanges.
''' </summary>
Public Class Lapjoint_ring
    Inherits Flange
End Class

Public Class Lapjoint_stubend
    Inherits Flange
End Class
