''' <summary>
''' Each miscellaneous component kind reuses an existing fitting class: a connector for most kinds,
''' an eccentric reducer for the offset one.
''' </summary>
Public Class Misc_Component
    Inherits Connector
End Class

Public Class Misc_Component_Angle
    Inherits Connector
End Class

Public Class Misc_Component_Offset
    Inherits Reducer_Eccentric
End Class

Public Class Misc_Hygenic
    Inherits Connector
End Class
