''' <summary>
''' Adds nothing; a connector is handled exactly as a Valve.
''' </summary>
Public Class Connector
    Inherits Valve
End Class

Public Class Cross
    Inherits Valve_4Way
End Class
