''' <summary>
''' Pairs a Position with a Double value named Ns.
''' </summary>
Public Class WeldPosNs
    Public Pos As New Position
    Public Ns As Double
End Class
