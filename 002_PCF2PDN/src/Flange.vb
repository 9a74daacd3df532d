''' <summary>
''' Reads one flange paragraph line by line, allocates its two end nodes and its material, and
''' writes the flange to the neutral file. Read, Process and write must be called in that order on
''' the same object, because write only outputs fields that the first two set. Unlike Elbow, it
''' parses no diameters, thicknesses or bend data, so those are written as defaults and no MPROP
''' record 2 is written.
''' </summary>
Public Class Flange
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
    Protected ComType As String = "FL"
    Protected ComId As String
    ''' <summary>
    ''' Taken from General when the flange is constructed.
    ''' </summary>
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
    ''' Handles one paragraph line per call; keywords other than the three below are ignored.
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
                ' Because of the Else, the first END-POINT fills only P1 and each later one
                ' overwrites P2; with a single END-POINT, P2 stays as constructed. Size is read
                ' only when there are at least five fields, and connection only when there are at
                ' least six.
                If (PointDefined = 0) Then 'First Point Yet to be defined
                    P1.x = General.Decode_double(s(1))
                    P1.y = General.Decode_double(s(2))
                    P1.z = General.Decode_double(s(3))
                    If (s.Length > 4) Then NS1 = General.decode_ns(s(4))
                    If (s.Length > 5) Then Conn1 = s(5)
                    PointDefined += 1
                Else
                    P2.x = General.Decode_double(s(1))
                    P2.y = General.Decode_double(s(2))
                    P2.z = General.Decode_double(s(3))
                    If (s.Length > 4) Then NS2 = General.decode_ns(s(4))
                    If (s.Length > 5) Then Conn2 = s(5)
                End If
            Case "ITEM-CODE"
                ItemCode = s(1)
            Case "WEIGHT"
                DryWt = General.decode_weight(s(1))
        End Select
    End Sub
    Public Sub AssignConns() 'Assign Connection numbers
        ' Both ends are allocated with False; a flange has no third node.
        Arrive = General.AllocateNode(P1, False)
        Leave = General.AllocateNode(P2, False)
    End Sub
    ''' <summary>
    ''' Must precede write: it sets Arrive, Leave and ComId, and replaces Material only when the
    ''' lookup returns text.
    ''' </summary>
    Public Sub Process() 'Process
        AssignConns()
        ComId = General.GenerateUniqueNumber
        Dim mat As String
        mat = General.GetMaterial(ItemCode) 'Get Item Code
        If (mat <> "") Then Material = mat 'Assign Material Property if found
    End Sub
    ''' <summary>
    ''' The lower-case name still answers calls to Write, since VB names are case-insensitive. Od
    ''' and Wtk are written as 0 because Read never sets them.
    ''' </summary>
    Public Sub write() 'Write in Neutral File
        'Write the Component Data
        General.Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave) 'No Component Detail Reference
        '                                          Ref-Num,Dryein ,WetWtin  ,Intfacein,Symbolid,radin,InsWtin
        'Write Component Material Properties
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        'Write Arrive Node
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        'Write Leave Node
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
    End Sub

End Class
