''' <summary>
''' Holds one two-ended valve parsed from keyword lines and writes it as comma-separated records.
''' Read takes one line at a time and fills the two end points, centre, sizes, diameter, wall
''' thickness, weight, item code and spindle direction. Process allocates node numbers for both ends
''' and the centre, replaces the component id and looks up a material. Write then emits a component
''' record and four MPROP records. OperatorWt, ValveType and ValveAng are public and are only
''' assigned from outside this class; Write prints whatever they hold at that moment.
''' </summary>
Public Class Valve
    Public einx As Integer
#Region "declarations"
    Protected P1, P2 As New Position
    Protected CPoint As New Position
    ''' <summary>
    ''' Reaches at most 1, so every END-POINT line after the first writes into P2.
    ''' </summary>
    Protected PointDefined As Short = 0
    Protected NS1, NS2 As Double
    Protected Wtk1, Wtk2 As Double
    Protected Od1, Od2 As Double
    Protected Conn1 As String = ""
    Protected Conn2 As String = ""
    Protected Rating1 As String = ""
    Protected Rating2 As String = ""
    Protected DryWt As Double
    Protected ComType As String = "VA"
    Protected ComId As String
    Protected PipeSpec As String = PipeLineRef
    Protected Code As String = "CODE0"
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = LoadSegId
    Protected Arrive, Leave, TanIP As Integer
    Protected Material As String
    Protected ItemCode As String
    Protected SpindleDir As String
    Public OperatorWt As String
    Public ValveType As String = ""
    Public ValveAng As Double = 0.0
#End Region
#Region "Methods"
    ''' <summary>
    ''' Splits on single spaces, and LineParams(0) selects the case. Unmatched keywords are ignored,
    ''' and short lines throw an index error.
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
            Case ODIA1
                If Double.TryParse(LineParams(1), Od1) Then Od1 = Decode_double(LineParams(1))
                ' If the text is not numeric, TryParse leaves Od1 at zero. Both ends always carry
                ' the same diameter, and likewise the same wall thickness below.
                Od2 = Od1
            Case WALLTHK1
                If Double.TryParse(LineParams(1), Wtk1) Then Wtk1 = Decode_double(LineParams(1))
                Wtk2 = Wtk1
            Case "WEIGHT"
                DryWt = decode_weight(LineParams(1))
            Case "UNIQUE-COMPONENT-IDENTIFIER", "UCI"
                ComId = ToName(LineParams(1))
            Case "ITEM-CODE"
                ItemCode = LineParams(1)
            Case "SPINDLE-DIRECTION"
                SpindleDir = LineParams(1)
        End Select
    End Sub
    Public Sub AssignConns()
        Arrive = AllocateNode(P1, False)
        Leave = AllocateNode(P2, False)
        TanIP = AllocateNode(CPoint, False)
    End Sub
    Public Sub Process()
        AssignConns()
        ' Overwrites any identifier read from a UCI line. It must run before Write, which
        ' otherwise prints that identifier and zero node numbers.
        ComId = GenerateUniqueNumber()
        Dim LMaterial As String = GetMaterial(ItemCode)
        If LMaterial <> "" Then
            Material = LMaterial
        End If
    End Sub
    Public Sub Write()
        ' No branch node exists, so the centre node follows directly after the two end nodes.
        Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave & "," & TanIP)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        ' Record 2 carries operator data. OperatorWt concatenates as empty if it was never
        ' assigned.
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",2," & OperatorWt & "," & ValveType & "," & ValveAng)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
    End Sub
#End Region
    Public Sub New()
    End Sub
End Class
