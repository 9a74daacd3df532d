''' <summary>
''' Adds no members, so Filter_Offset behaves exactly as Reducer_Eccentric does.
''' </summary>
Public Class Filter_Offset
    Inherits Reducer_Eccentric
End Class
