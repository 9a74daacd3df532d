''' <summary>
''' Holds a three-way valve whose three ends all arrive as END-POINT lines, in order inlet, outlet,
''' branch, plus a centre point. Read fills the points, sizes, diameters, wall thicknesses, weight
''' and item code. Process allocates node numbers for the three ends and the centre, replaces the
''' component id and may replace the "LMB" default material. Write then emits a component record and
''' five MPROP records. The public operator fields are assigned from outside and printed as they
''' stand.
''' </summary>
Public Class Valve_3Way
    Public einx As Integer
    Protected P1 As New Position, P2 As New Position, P3 As New Position
    Protected CPoint As New Position
    ''' <summary>
    ''' Steps 0, 1, 2, 3 as END-POINT lines arrive. A fourth or later END-POINT line overwrites P3,
    ''' since only counts 0 and 1 are tested.
    ''' </summary>
    Protected PointDefined As Short = 0
    Protected NS1, NS2, NS3 As Double
    Protected Wtk1, Wtk2, Wtk3 As Double
    Protected Od1, Od2, Od3 As Double
    Protected Conn1 As String = ""
    Protected Conn2 As String = ""
    Protected Conn3 As String = ""
    Protected Rating1 As String = ""
    Protected Rating2 As String = ""
    Protected Rating3 As String = ""
    Public OperatorWt As String
    Public ValveType As String = ""
    Public ValveAng As Double = 0.0
    Protected DryWt As Double
    Protected ComType As String = "3W"
    Protected ComId As String
    Protected PipeSpec As String = PipeLineRef
    Protected Code As String = "CODE0"
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = LoadSegId
    Protected Arrive, Leave, TanIP, BranIP As Integer
    Protected Material As String = "LMB"
    Protected RThick As Double = 0.0
    Protected ItemCode As String
    Public Sub Read(ByVal LineInfo As String)
        Dim LineParams() As String = Split(LineInfo, " ")
        Select Case LineParams(0)
            Case "END-POINT"
                If PointDefined = 0 Then
                    P1.x = Decode_double(LineParams(1))
                    P1.y = Decode_double(LineParams(2))
                    P1.z = Decode_double(LineParams(3))
                    NS1 = decode_ns(LineParams(4))
                    If LineParams.Length > 5 Then
                        Conn1 = LineParams(5)
                    End If
                    PointDefined += 1S
                Else
                    ' The second end point goes to P2 and every further one to P3, which
                    ' AssignConns uses as the branch.
                    If PointDefined = 1 Then
                        P2.x = Decode_double(LineParams(1))
                        P2.y = Decode_double(LineParams(2))
                        P2.z = Decode_double(LineParams(3))
                        NS2 = decode_ns(LineParams(4))
                        If LineParams.Length > 5 Then
                            Conn2 = LineParams(5)
                        End If
                        PointDefined += 1S
                    Else
                        P3.x = Decode_double(LineParams(1))
                        P3.y = Decode_double(LineParams(2))
                        P3.z = Decode_double(LineParams(3))
                        NS3 = decode_ns(LineParams(4))
                        If LineParams.Length > 5 Then
                            Conn3 = LineParams(5)
                        End If
                        PointDefined += 1S
                    End If
                End If
            Case "CENTRE-POINT"
                CPoint.x = Decode_double(LineParams(1))
                CPoint.y = Decode_double(LineParams(2))
                CPoint.z = Decode_double(LineParams(3))
            Case ODIA1
                If Double.TryParse(LineParams(1), Od1) Then Od1 = Decode_double(LineParams(1))
                ' The outlet copies the inlet diameter. ODIA2 below sets only the third end.
                Od2 = Od1
            Case ODIA2
                If Double.TryParse(LineParams(1), Od3) Then Od3 = Decode_double(LineParams(1))
            Case WALLTHK1
                If Double.TryParse(LineParams(1), Wtk1) Then Wtk1 = Decode_double(LineParams(1))
                ' The outlet copies the inlet wall thickness, and WALLTHK2 sets only the third
                ' end.
                Wtk2 = Wtk1
            Case WALLTHK2
                If Double.TryParse(LineParams(1), Wtk3) Then Wtk3 = Decode_double(LineParams(1))
            Case "WEIGHT"
                DryWt = decode_weight(LineParams(1))
            Case "UNIQUE-COMPONENT-IDENTIFIER", "UCI"
                ComId = ToName(LineParams(1))
            Case "ITEM-CODE"
                ItemCode = LineParams(1)
        End Select
    End Sub
    Public Sub AssignConns()
        Arrive = AllocateNode(P1, False)
        Leave = AllocateNode(P2, False)
        ' The branch node comes from the third END-POINT, not from a separate branch-point
        ' keyword.
        BranIP = AllocateNode(P3, False)
        TanIP = AllocateNode(CPoint, False)
    End Sub
    Public Sub Process()
        AssignConns()
        ' Replaces any identifier that Read took from a UCI line.
        ComId = GenerateUniqueNumber()
        Dim LMaterial As String = GetMaterial(ItemCode)
        ' An empty lookup result keeps the "LMB" initial value.
        If LMaterial <> "" Then
            Material = LMaterial
        End If
    End Sub
    Public Sub Write()
        ' Node order is arrive, leave, branch, centre, matching the Tee record layout.
        Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave & "," & BranIP & "," & TanIP)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        ' Record 2 holds the publicly assigned operator weight, valve type and angle.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",2," & OperatorWt & "," & ValveType & "," & ValveAng)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
        ' Record 5 describes the third end point with the same field order as records 3 and 4.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",5," & NS3 & "," & Od3 & "," & Conn3 & "," & Wtk3 & "," & Rating3 & "," & SegId)
    End Sub
End Class
