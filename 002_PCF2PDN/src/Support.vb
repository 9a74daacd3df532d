''' <summary>
''' A support at one point (CO-ORDS). Its point breaks the pipe it lies on, and it is written as one
''' zero-length "HA" record at its node, in the form of Olet's.
''' </summary>
Public Class Support
    Public einx As Integer
    Protected P1 As New Position
    Protected DryWt As Double
    Protected ComId As String
    Protected PipeSpec As String = PipeLineRef
    Protected Code As String = "CODE0"
    Protected Arrive As Integer
    Protected Material As String
    Protected SymbolId As String = 0
    Protected ItemCode As String
    Public SupportType As String = ""

    Public Sub Read(ByVal LineInfo As String)

        Dim s() As String

        s = Split(LineInfo)

        Select Case s(0)

            Case "CO-ORDS"   ' Co-ordinate of support

                P1.x = Decode_double(s(1))
                P1.y = Decode_double(s(2))
                P1.z = Decode_double(s(3))

                SupportPntsCount = SupportPntsCount + 1

                ReDim Preserve SupportPnts(SupportPntsCount)
                SupportPnts(SupportPntsCount) = P1

            Case "SKEY"
                SupportType = s(1)

            Case "ITEM-CODE"
                ItemCode = s(1)

            Case "WEIGHT"
                DryWt = decode_weight(s(1))

        End Select

    End Sub

    Public Sub Process()

        Arrive = AllocateNode(P1, False)

        ComId = GenerateUniqueNumber()

        Dim itemMaterial As String = GetMaterial(ItemCode)

        If itemMaterial <> "" Then
            Me.Material = itemMaterial
        End If

    End Sub

    Public Sub Write()

        Nfile.Write("HA," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Arrive & "," & SupportType)

        Nfile.Write(MPROP & ",HA," & ComId & ",1," & Material & _
                    "," & DryWt & ",99," & SymbolId)

        Nfile.Write(MPROP & ",HA," & ComId & ",2,0,0,0,0,0,0")

        Nfile.Write(MPROP & ",HA," & ComId & ",4,1,0,0,0,0,1")

    End Sub
End Class
