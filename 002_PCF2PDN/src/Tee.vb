' Holds one tee parsed from keyword lines and turns it into comma-separated records. Read is fed
' one line at a time and fills the points, sizes, diameters, wall thicknesses, pad angle, weight
' and item code. Process then gets node numbers for the two ends, the centre and the branch,
' replaces the component id, looks up a material, and rebuilds a missing end point by mirroring
' the other end through the centre. Write emits one component record and five MPROP records. Write
' relies on Process having run first, because the node numbers and the id are only set there.
Imports System
Imports System.Math
Public Class Tee
    Public einx As Integer
    Protected P1 As New Position
    Protected P2 As New Position
    Protected CPoint As New Position
    Protected BPoint As New Position
    ''' <summary>
    ''' Counts END-POINT lines taken into P1. It never goes past 1, so the second and every later
    ''' END-POINT line writes into P2.
    ''' </summary>
    Protected PointDefined As Short = 0
    ''' <summary>
    ''' Suffix 1 and 2 are the run ends and 3 is the branch. Process treats an NS1 or NS2 of zero as
    ''' an end point that was not supplied.
    ''' </summary>
    Protected NS1, NS2, NS3 As Double
    Protected Wtk1, Wtk2, Wtk3 As Double
    Protected Od1, Od2, Od3 As Double
    Protected Conn1 As String = ""
    Protected Conn2 As String = ""
    Protected Conn3 As String = ""
    Protected Rating1 As String = ""
    Protected Rating2 As String = ""
    Protected Rating3 As String = ""
    Protected DryWt As Double
    Protected ComType As String = "TW"
    Protected ComId As String
    ''' <summary>
    ''' These initialisers read PipeLineRef and LoadSegId when the tee is constructed, so later
    ''' reassignments of those values do not reach this object.
    ''' </summary>
    Protected PipeSpec As String = PipeLineRef
    Protected Code As String = "CODE0"
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = LoadSegId
    Protected Arrive, Leave, TanIP, BranIP As Integer
    Protected Material As String
    Protected RThick As Double = 0.0
    Protected PadAngle As Double = 0.0
    Protected PadLength As Double = 0.0
    Protected ItemCode As String
    ''' <summary>
    ''' Splits on single spaces, so LineParams(0) is the keyword and the rest are its values.
    ''' Unmatched keywords are ignored, and a line with fewer items than its case indexes throws an
    ''' index error.
    ''' </summary>
    Public Sub Read(ByVal LineInfo As String)
        Dim LineParams() As String = Split(LineInfo, " ")
        Select Case LineParams(0)
            Case "END-POINT"
                If PointDefined = 0 Then
                    P1.x = Decode_double(LineParams(1))
                    P1.y = Decode_double(LineParams(2))
                    P1.z = Decode_double(LineParams(3))
                    NS1 = decode_ns(LineParams(4))
                    ' The connection type is an optional sixth item. When it is absent, the field
                    ' keeps its empty default.
                    If LineParams.Length > 5 Then
                        Conn1 = LineParams(5)
                    End If
                    PointDefined += 1S
                Else
                    P2.x = Decode_double(LineParams(1))
                    P2.y = Decode_double(LineParams(2))
                    P2.z = Decode_double(LineParams(3))
                    NS2 = decode_ns(LineParams(4))
                    If LineParams.Length > 5 Then
                        Conn2 = LineParams(5)
                    End If
                End If
            Case "CENTRE-POINT"
                CPoint.x = Decode_double(LineParams(1))
                CPoint.y = Decode_double(LineParams(2))
                CPoint.z = Decode_double(LineParams(3))
            Case "BRANCH1-POINT"
                BPoint.x = Decode_double(LineParams(1))
                BPoint.y = Decode_double(LineParams(2))
                BPoint.z = Decode_double(LineParams(3))
                NS3 = decode_ns(LineParams(4))
                If LineParams.Length > 5 Then
                    Conn3 = LineParams(5)
                End If
            Case ODIA1
                ' TryParse only acts as a number check here. On success the value is re-read
                ' through Decode_double; on failure TryParse leaves Od1 at zero. Both run ends
                ' then share the inlet diameter.
                If Double.TryParse(LineParams(1), Od1) Then Od1 = Decode_double(LineParams(1))
                Od2 = Od1
            Case ODIA2
                ' The second diameter applies only to the branch end.
                If Double.TryParse(LineParams(1), Od3) Then Od3 = Decode_double(LineParams(1))
            Case WALLTHK1
                If Double.TryParse(LineParams(1), Wtk1) Then Wtk1 = Decode_double(LineParams(1))
                Wtk2 = Wtk1
            Case WALLTHK2
                If Double.TryParse(LineParams(1), Wtk3) Then Wtk3 = Decode_double(LineParams(1))
            Case "ANGLE"
                PadAngle = Decode_Angle(LineParams(1))
            Case "WEIGHT"
                DryWt = decode_weight(LineParams(1))
            Case "UNIQUE-COMPONENT-IDENTIFIER", "UCI"
                ComId = ToName(LineParams(1))
            Case "ITEM-CODE"
                ItemCode = LineParams(1)
        End Select
    End Sub
    Public Sub AssignConns()
        ' Each point's node number is kept for Write's component record.
        Arrive = AllocateNode(P1, False)
        Leave = AllocateNode(P2, False)
        TanIP = AllocateNode(CPoint, False)
        BranIP = AllocateNode(BPoint, False)
    End Sub
    Public Sub Process()
        AssignConns()
        ' Replaces any identifier that Read took from a UCI line.
        ComId = GenerateUniqueNumber()
        Dim LMaterial As String = GetMaterial(ItemCode)
        If LMaterial <> "" Then
            Material = LMaterial
        End If
        ' The missing end is the mirror of the other end through the centre. For example, centre
        ' (100,0,0) and P2 (150,0,0) give P1 (50,0,0). If both NS values are zero, neither block
        ' runs.
        If NS1 = 0 And NS2 <> 0 Then
            NS1 = NS2
            P1.x = 2 * CPoint.x - P2.x
            P1.y = 2 * CPoint.y - P2.y
            P1.z = 2 * CPoint.z - P2.z
            ' Reallocated because AssignConns already ran with the point as it was before the
            ' rebuild.
            Arrive = AllocateNode(P1, False)
            Dim Log As String
            Log = "END-POINT of TEE with CENTRE-POINT at (" & CPoint.x & "," & _
                     CPoint.y & "," & CPoint.z & ")" & " is not available. Hence, computed using the direction and the distance between END-POINT and CENTRE-POINT."
            AppendLogArr(Log)
        End If
        ' Runs after the block above. That block sets NS2-derived NS1 but leaves NS2 non-zero, so
        ' at most one end is rebuilt per call.
        If NS2 = 0 And NS1 <> 0 Then
            NS2 = NS1
            P2.x = 2 * CPoint.x - P1.x
            P2.y = 2 * CPoint.y - P1.y
            P2.z = 2 * CPoint.z - P1.z
            Leave = AllocateNode(P2, False)
            Dim Log As String
            Log = "END-POINT of TEE with CENTRE-POINT at (" & CPoint.x & "," & _
                     CPoint.y & "," & CPoint.z & ")" & " is not available. Hence, computed using the direction and the distance between END-POINT and CENTRE-POINT."
            AppendLogArr(Log)
        End If
    End Sub
    Public Sub Write()
        ' Node numbers are written as arrive, leave, branch, centre, which is not the order
        ' AssignConns allocates them in.
        Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave & "," & BranIP & "," & TanIP)
        ' MPROP record 1 holds general properties. Material is Nothing unless GetMaterial returned
        ' text, and it concatenates as empty.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        ' Record 2 is the tee-specific data. Of its fields, Read sets only PadAngle.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",2," & RThick & "," & PadAngle & "," & PadLength)
        ' Records 3, 4 and 5 describe end 1, end 2 and the branch, each with the same field order.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",5," & NS3 & "," & Od3 & "," & Conn3 & "," & Wtk3 & "," & Rating3 & "," & SegId)
    End Sub
End Class
