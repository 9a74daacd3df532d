''' <summary>
''' Holds six P values and six T values for one load segment and writes them as MLOAD records keyed
''' by SegId.
''' </summary>
Public Class Loads
    Public P1 As Double = 0
    Public P2 As Double = 0
    Public P3 As Double = 0
    Public P4 As Double = 0
    Public P5 As Double = 0
    Public P6 As Double = 0
    Public T1 As Double = 0
    Public T2 As Double = 0
    Public T3 As Double = 0
    Public T4 As Double = 0
    Public T5 As Double = 0
    Public T6 As Double = 0
    Public SegId As String

    Public Sub write()

        ' The first record covers cases 1 to 3, and the second covers 4 to 6 and adds SpGravity.
        ' Each P value is followed by its T value.
        Nfile.Write(MLOAD & "," & SegId & ",1,3," & P1 & "," & T1 & "," & P2 & "," & T2 & "," & P3 & "," & T3)
        Nfile.Write(MLOAD & "," & SegId & ",4,6," & P4 & "," & T4 & "," & P5 & "," & T5 & "," & P6 & "," & T6 & "," & SpGravity)
        Nfile.Write("LSET," & SegId & ",3,5,6,3")

    End Sub 'generate part 1 and 4 of mload

    Function GenerateSegId() As Double

        ' Assign a random Number
        Randomize(10000)
        ' Rnd is in [0,1), so Int gives 10000 to 109998. The result is also copied to the shared
        ' LoadSegId, which new Olet objects take as their SegId.
        SegId = CInt(Int((99999 * Rnd()) + 10000))
        LoadSegId = SegId

    End Function
End Class
