Namespace Utility
''' <summary>
''' Holds extra data for one node, filled by PCF lines: CO-ORDS fixes the node number, ATTRIBUTE1
''' sets NX–NZ, and ATTRIBUTE2 sets forces and moments.
''' </summary>
Public Class LNodes
    Public Node As Integer
    Public NX As Double
    Public NY As Double
    Public NZ As Double
    Public AX As Double
    Public AY As Double
    Public AZ As Double
    Public Type As String
    ''' <summary>
    ''' The default of 1 goes into both output records unless changed elsewhere.
    ''' </summary>
    Public Service As Integer = 1
    Public Pos As New Position

    ' exclusive data for exception flanges in ccflang.pcf files
    Public FX As Double
    Public FY As Double
    Public FZ As Double
    Public MX As Double
    Public MY As Double
    Public MZ As Double
    ''' <summary>
    ''' TAM and ALL decide which records write emits; if neither line was read, write outputs
    ''' nothing.
    ''' </summary>
    Public TAM As Boolean = False
    Public ALL As Boolean = False

    Public Sub Read(ByVal LineInfo As String)

        ' Splitting on one space means doubled spaces yield empty tokens, and a line with too few
        ' tokens raises an index error below.
        Dim s() As String = Split(LineInfo, " ")

        Select Case s(0)

            Case "CO-ORDS"

                Pos.x = Decode_double(s(1))
                Pos.y = Decode_double(s(2))
                Pos.z = Decode_double(s(3))

                Node = AllocateNode(Pos, False)

            Case "ATTRIBUTE1"

                NX = Decode_double(s(1))
                NY = Decode_double(s(2))
                NZ = Decode_double(s(3))

                ' Reading ATTRIBUTE1 always resets AX–AZ to zero, so the MV record carries zeros
                ' there.
                AX = 0.0
                AY = 0.0
                AZ = 0.0
                TAM = True

            Case "ATTRIBUTE2"

                FX = Decode_force(s(1))
                FY = Decode_force(s(2))
                FZ = Decode_force(s(3))
                MX = Decode_moment(s(4))
                MY = Decode_moment(s(5))
                MZ = Decode_moment(s(6))
                ALL = True

        End Select

    End Sub

    Public Sub write()

        ' With Node 12 and NX–NZ of 1, 0 and 0, this writes MLNOD,12,MV,1,1,0,0,0,0,0.
        If TAM Then Nfile.Write(MLNOD & "," & Node & ",MV," & Service & "," & NX & "," & NY & "," & NZ & "," & AX & "," & AY & "," & AZ)
        If ALL Then Nfile.Write(MLNOD & "," & Node & ",AL," & Service & "," & FX & "," & FY & "," & FZ & "," & MX & "," & MY & "," & MZ)

    End Sub

End Class
End Namespace
