''' <summary>
''' Adds no members, so Elbo_teed objects behave exactly as Tee objects do.
''' </summary>
Public Class Elbo_teed
    Inherits Tee
End Class
