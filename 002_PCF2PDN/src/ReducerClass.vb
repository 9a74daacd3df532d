''' <summary>
''' Two ends of different bore, read and written as a Flange under the type code "RC".
''' </summary>
Public Class Reducer_Concentric
    Inherits Flange
    Public Sub New()
        ComType = "RC"
    End Sub
End Class

''' <summary>
''' Behaves as Reducer_Concentric under the type code "RE".
''' </summary>
Public Class Reducer_Eccentric
    Inherits Reducer_Concentric
    Public Sub New()
        ComType = "RE"
    End Sub
End Class

Public Class Reducer_Concentric_teed
    Inherits Tee
End Class

Public Class Cap
    Inherits Flange
End Class

Public Class Safety_Disc
    Inherits Flange
End Class
