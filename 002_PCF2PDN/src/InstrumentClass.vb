''' <summary>
''' Each instrument variant is handled exactly as an existing fitting class (connector, valve,
''' eccentric reducer or tee) and adds no members of its own.
''' </summary>
Public Class Instrument
    Inherits Connector
End Class

Public Class Instrument_3Way
    Inherits Valve_3Way
End Class

Public Class Instrument_4Way
    Inherits Valve_4Way
End Class

Public Class Instrument_Angle
    Inherits Connector
End Class

Public Class Instrument_Offset
    Inherits Reducer_Eccentric
End Class

Public Class Instrument_tee
    Inherits Tee
End Class
