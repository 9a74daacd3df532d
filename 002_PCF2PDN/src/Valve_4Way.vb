''' <summary>
''' Turns the text lines for one four-way valve into a set of comma-separated output records. Each
''' Read call handles one line: its first space-separated token picks the field to fill, and
''' END-POINT lines fill P1 to P4 in the order they arrive. After all lines are read, Process
''' creates node numbers for the four endpoints and the centre point, assigns an id, and looks up
''' the material. Write then emits one component row and six numbered MPROP rows, so it needs the
''' results of Process.
''' </summary>
Public Class Valve_4Way
    Protected P1 As New Position
    Protected P2 As New Position
    Protected P3 As New Position
    Protected P4 As New Position
    Protected CPoint As New Position
    ''' <summary>
    ''' Counts the END-POINT lines taken so far. Values 0, 1 and 2 send the next point to P1, P2 and
    ''' P3; every later END-POINT line goes to P4 and overwrites it.
    ''' </summary>
    Protected PointDefined As Int16 = 0
    ''' <summary>
    ''' Suffixes 1 to 4 follow endpoint order. Read sets Od and Wtk in pairs, 1 with 2 and 3 with 4.
    ''' </summary>
    Protected NS1, NS2, NS3, NS4, Wtk1, Wtk2, Wtk3, Wtk4, Od1, Od2, Od3, Od4 As Double
    Protected Conn1 As String = "", Conn2 As String = "", Conn3 As String = "", Conn4 As String = ""
    Protected Rating1 As String = "", Rating2 As String = "", Rating3 As String = "", Rating4 As String = ""
    Public OperatorWt As String ' Weight
    Public ValveType As String = "" ' Valve Kind
    Public ValveAng As Double = 0.0  ' Valve Angle 
    Protected DryWt As Double
    Protected ComType As String = "4W"
    Protected ComId As String
    ''' <summary>
    ''' PipeLineRef and LoadSegId are read when the object is built, so the record keeps the values
    ''' current at that moment.
    ''' </summary>
    Protected PipeSpec As String = PCF2PDN.PipeLineRef
    Protected Code As String = "CODE0"
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = LoadSegId
    Protected Arrive, Leave, TanIP, BranIP1, BranIP2 As Integer
    Protected Material As String = "LMB"
    Protected RThick As Double = 0.0
    Protected ItemCode As String
    Public einx As Integer

    Public Sub Read(ByVal LineInfo As String)

        ' Source Information
        Dim arrInLine() As String
        Dim currInstruc As String

        ' Splits on single spaces, so a double space gives an empty token and shifts the later
        ' indexes. For example, "END-POINT 100.0 200.0 300.0 150" gives coordinates at indexes 1
        ' to 3 and the size at index 4. A shorter line throws when a missing index is read.
        arrInLine = Split(LineInfo, " ")
        currInstruc = arrInLine(0)
        Select Case currInstruc
            Case "END-POINT"
                If (PointDefined = 0) Then
                    P1.x = Decode_double(arrInLine(1))
                    P1.y = Decode_double(arrInLine(2))
                    P1.z = Decode_double(arrInLine(3))
                    NS1 = decode_ns(arrInLine(4))
                    ' The sixth token is optional; without it the connection string stays "".
                    If (arrInLine.Length > 5) Then Conn1 = arrInLine(5)
                    PointDefined += 1
                Else
                    If (PointDefined = 1) Then
                        P2.x = Decode_double(arrInLine(1))
                        P2.y = Decode_double(arrInLine(2))
                        P2.z = Decode_double(arrInLine(3))
                        NS2 = decode_ns(arrInLine(4))
                        If (arrInLine.Length > 5) Then Conn2 = arrInLine(5)
                        PointDefined += 1
                    Else
                        If (PointDefined = 2) Then
                            P3.x = Decode_double(arrInLine(1))
                            P3.y = Decode_double(arrInLine(2))
                            P3.z = Decode_double(arrInLine(3))
                            NS3 = decode_ns(arrInLine(4))
                            If (arrInLine.Length > 5) Then Conn3 = arrInLine(5)
                            PointDefined += 1
                        Else
                            P4.x = Decode_double(arrInLine(1))
                            P4.y = Decode_double(arrInLine(2))
                            P4.z = Decode_double(arrInLine(3))
                            NS4 = decode_ns(arrInLine(4))
                            If (arrInLine.Length > 5) Then Conn4 = arrInLine(5)
                        End If
                    End If
                    End If

            Case ODIA1
                ' TryParse sets Od1 to 0 when the token is not numeric. Only a numeric token is
                ' then decoded again with Decode_double.
                If (Double.TryParse(arrInLine(1), Od1) = True) Then
                    Od1 = Decode_double(arrInLine(1))
                End If
                ' The first and second connections share one outside diameter.
                Od2 = Od1

            Case ODIA2
                If (Double.TryParse(arrInLine(1), Od3) = True) Then
                    Od3 = Decode_double(arrInLine(1))
                End If
                ' The third and fourth connections share the second diameter.
                Od4 = Od3

            Case WALLTHK1
                If (Double.TryParse(arrInLine(1), Wtk1) = True) Then
                    Wtk1 = Decode_double(arrInLine(1))
                End If
                Wtk2 = Wtk1

            Case WALLTHK2
                If (Double.TryParse(arrInLine(1), Wtk3) = True) Then
                    Wtk3 = Decode_double(arrInLine(1))
                End If
                Wtk4 = Wtk3

            Case "CENTRE-POINT"
                CPoint.x = Decode_double(arrInLine(1))
                CPoint.y = Decode_double(arrInLine(2))
                CPoint.z = Decode_double(arrInLine(3))

            Case "WEIGHT"
                DryWt = decode_weight(arrInLine(1))

            Case "ITEM-CODE"
                ItemCode = arrInLine(1)

        End Select
    End Sub

    ''' <summary>
    ''' Each node comes from one position: Arrive and Leave from the first two endpoints, the branch
    ''' nodes from the third and fourth, and TanIP from the centre point.
    ''' </summary>
    Public Sub AssignConns()   ''' creating connection nodes
        Arrive = AllocateNode(P1, False)
        Leave = AllocateNode(P2, False)
        BranIP1 = AllocateNode(P3, False)
        BranIP2 = AllocateNode(P4, False)
        TanIP = AllocateNode(CPoint, False)
    End Sub

    ''' <summary>
    ''' Run this after every Read call, because node allocation uses the final positions and
    ''' GetMaterial uses ItemCode.
    ''' </summary>
    Public Sub Process()
        AssignConns()
        ComId = GenerateUniqueNumber()
        ' Material assignement
        Dim mat As String = GetMaterial(ItemCode)
        ' An empty lookup result keeps the default "LMB".
        If (mat <> "") Then Material = mat
    End Sub

    Public Sub Write()
        ' Writes type, id, spec, an empty field, code, then the five node numbers in the order
        ' Arrive, Leave, BranIP1, BranIP2, TanIP.
        Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave & "," & BranIP1 & "," & BranIP2 & "," & TanIP)
        ' Mat Props Record 1
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        ' Mat Props Record 2
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",2," & OperatorWt & "," & ValveType & "," & ValveAng)
        ' Mat Props Record 3  --- first connection ---
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        ' Mat Props Record 4  --- second connection ---
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
        ' Mat Props Record 5  --- third connection ---
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",5," & NS3 & "," & Od3 & "," & Conn3 & "," & Wtk3 & "," & Rating3 & "," & SegId)
        ' Mat Props Record 6  --- fourth connection ---
        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",6," & NS4 & "," & Od4 & "," & Conn4 & "," & Wtk4 & "," & Rating4 & "," & SegId)
    End Sub

End Class
