''' <summary>
''' An angle valve that takes all its behaviour from Connector.
''' </summary>
Public Class Valve_Angle
    Inherits Connector
End Class
