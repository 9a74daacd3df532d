''' <summary>
''' Element types that General creates by itself, with the IDs PcfFile.AllocateElement takes.
''' </summary>
Public Enum ElementDef As Short
    Pipe = 1
    Bend = 4
End Enum
