''' <summary>
''' A Y-piece fitting that takes all its behaviour from Tee.
''' </summary>
Public Class Y_Piece_fitting
    Inherits Tee
End Class
