''' <summary>
''' Converts a gasket paragraph to neutral-file records typed "PI", and drops gaskets whose end
''' points are incomplete. Read marks the gasket invalid when any END-POINT line has fewer than five
''' fields. That flag makes Process skip node allocation and makes Write log the exclusion instead
''' of writing records. Copy duplicates another gasket's fields, and the properties expose the end
''' points and segment id.
''' </summary>
Public Class Gasket
    Public einx As Integer 'Index in main array
    Protected P1 As New Position
    Protected P2 As New Position
    Protected PointDefined As Int16 = 0

    Protected NS1 As Double
    Protected NS2 As Double
    Protected Wtk1 As Double
    Protected Wtk2 As Double
    Protected Od1 As Double
    Protected Od2 As Double
    Protected Conn1 As String = ""
    Protected Conn2 As String = ""
    Protected Rating1 As String = ""
    Protected Rating2 As String = ""
    Protected DryWt As Double
    Protected ComType As String = "PI"
    Protected ComId As String
    Protected PipeSpec As String = General.PipeLineRef
    Protected Code As String = "CODE0"
    Protected Arrive As Integer 'Connected Node Number
    Protected Leave As Integer
    Protected Material As String
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = General.LoadSegId
    Protected ItemCode As String
    ''' <summary>
    ''' Starts True and is only ever cleared, so one short END-POINT line excludes the whole gasket,
    ''' however many valid ones follow.
    ''' </summary>
    Protected ValidGasket As Boolean = True
    Public Property valP1() As Position
        Get
            Return P1
        End Get
        Set(ByVal value As Position)
            P1 = value
        End Set
    End Property
    Public Property valP2() As Position
        Get
            Return P2
        End Get
        Set(ByVal value As Position)
            P2 = value
        End Set
    End Property
    Public Property ValSegId() As String
        Get
            Return SegId
        End Get
        Set(ByVal value As String)
            SegId = value
        End Set
    End Property
    ''' <summary>
    ''' ComType and ValidGasket are not copied, so the target keeps its own values for both.
    ''' </summary>
    Public Sub Copy(ByVal Pi As Gasket) 'Copies the Pipe information
        P1 = Pi.P1
        P2 = Pi.P2
        PointDefined = Pi.PointDefined
        NS1 = Pi.NS1
        NS2 = Pi.NS2
        Wtk1 = Pi.Wtk1
        Wtk2 = Pi.Wtk2
        Od1 = Pi.Od1
        Od2 = Pi.Od2
        Conn1 = Pi.Conn1
        Conn2 = Pi.Conn2
        Rating1 = Pi.Rating1
        Rating2 = Pi.Rating2
        DryWt = Pi.DryWt
        ComId = Pi.ComId
        PipeSpec = Pi.PipeSpec
        Code = Pi.Code
        Arrive = Pi.Arrive
        Leave = Pi.Leave
        Material = Pi.Material
        WetWt = Pi.WetWt
        IntenFacAtCen = Pi.IntenFacAtCen
        Radius = Pi.Radius
        InsulationWt = Pi.InsulationWt
        SymbolId = Pi.SymbolId
        SegId = Pi.SegId
        ItemCode = Pi.ItemCode
    End Sub
    ''' <summary>
    ''' One paragraph line per call; unknown keywords are ignored.
    ''' </summary>
    Public Sub Read(ByVal LineInfo As String) 'Reads the Paragraph containing the following info
        '             END-POINT     3810     -5055         0   0           1   1
        '             UCI           EL002
        '             ANGLE         90.000000
        '             BEND-RADIUS   1430
        '             NUMBER-OF-OUTSIDE-DIAMETERS  2
        '             OUTSIDE-DIAMETER             406.4  6.35 1
        '             OUTSIDE-DIAMETER             406.4  6.35 2
        '             NUMBER-OF-WALL-THICKNESS     2
        '             WALL-THICKNESS     6.35         1
        '             WALL-THICKNESS     6.35         2
        '             NUMBER-OF-CLADDING-THICKNESS 2
        '             CLADDING-THICKNESS 12.7  30  0
        '             CLADDING-THICKNESS 12.7  30  1
        '             GENERIC-DENSITY    0.2
        '             ITEM-CODE         TUBE 0
        '             WEIGHT     180
        Dim s() As String = Split(LineInfo, " ")
        Dim SecParaKey As String = s(0)
        Select Case SecParaKey
            Case "END-POINT"
                ' Fewer than five fields means there is no size after the coordinates, so the
                ' gasket is marked invalid and nothing from this line is stored.
                If (s.Length < 5) Then 'Only origin defined
                    ValidGasket = False
                Else
                    ' As in Flange, the first valid END-POINT goes to P1 and every later one
                    ' overwrites P2.
                    If (PointDefined = 0) Then 'First Point Yet to be defined
                        P1.x = General.Decode_double(s(1))
                        P1.y = General.Decode_double(s(2))
                        P1.z = General.Decode_double(s(3))
                        NS1 = General.decode_ns(s(4))
                        If (s.Length > 5) Then Conn1 = s(5)
                        PointDefined += 1
                    Else
                        P2.x = General.Decode_double(s(1))
                        P2.y = General.Decode_double(s(2))
                        P2.z = General.Decode_double(s(3))
                        NS2 = General.decode_ns(s(4))
                        If (s.Length > 5) Then Conn2 = s(5)
                    End If
                End If
            Case General.ODIA1
                ' Unparsable text leaves Od1 at 0, and both ends share the diameter; wall
                ' thickness below follows the same rule.
                If (Double.TryParse(s(1), Od1)) Then Od1 = General.Decode_double(s(1))
                Od2 = Od1
            Case General.WALLTHK1
                If (Double.TryParse(s(1), Wtk1)) Then Wtk1 = General.Decode_double(s(1))
                Wtk2 = Wtk1
            Case "ITEM-CODE"
                ItemCode = s(1)
            Case "WEIGHT"
                DryWt = General.decode_weight(s(1))
            ' Either keyword sets ComId, but Process replaces it for valid gaskets, so the input
            ' identifier survives only for invalid ones, where it appears in the log.
            Case "UNIQUE-COMPONENT-IDENTIFIER", "UCI"
                ComId = General.ToName(s(1))
        End Select
    End Sub
    Public Sub AssignConns() 'Assign Connection numbers
        Arrive = General.AllocateNode(P1, False)
        Leave = General.AllocateNode(P2, False)
    End Sub
    Public Sub Process() 'Process
        ' Invalid gaskets get no nodes, no new id and no material.
        If (ValidGasket) Then
            AssignConns()
            ComId = General.GenerateUniqueNumber
            Dim mat As String
            mat = General.GetMaterial(ItemCode) 'Get Item Code
            If (mat <> "") Then Material = mat 'Assign Material Property if found
        End If
    End Sub
    ''' <summary>
    ''' A valid gasket writes the component line with two nodes and MPROP records 1, 3 and 4. An
    ''' invalid one writes nothing to the neutral file and adds a single log entry.
    ''' </summary>
    Public Sub Write() 'Write in Neutral File
        If (ValidGasket) Then
            'Write the Component Data
            General.Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave) 'No Component Detail Reference
            '                                          Ref-Num,Dryein ,WetWtin  ,Intfacein,Symbolid,radin,InsWtin
            'Write Component Material Properties
            General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
            'Write Arrive Node
            General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
            'Write Leave Node
            General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
        Else
            ' ComId here is the converted UCI value, or empty if no UCI line was read.
            General.AppendLogArr("For Gasket " & ComId & " End points are not defined properly. Hence excluded from transfer.")
        End If
    End Sub

End Class
