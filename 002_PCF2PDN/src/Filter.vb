''' <summary>
''' Adds no members, so Filter objects behave exactly as Connector objects do.
''' </summary>
Public Class Filter
    Inherits Connector
End Class
