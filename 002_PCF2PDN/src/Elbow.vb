''' <summary>
''' Turns one bend paragraph of the input into neutral-file records. Read is called once per
''' paragraph line and fills the end points, centre point, sizes, angle, radius, weight and item
''' code. Process must run next: it allocates node numbers through General, assigns a fresh id,
''' looks up the material and settles a bend radius. Write then emits a component line and four
''' MPROP records. The three calls share only this object's fields, so calling Write before Process
''' leaves the node numbers at 0 and the id empty.
''' </summary>
Public Class Elbow
    Public einx As Integer 'Index in main array
    Protected P1 As New Position
    Protected P2 As New Position
    Protected CPoint As New Position
    ''' <summary>
    ''' Read only tests this for 0 and raises it once, so it stays 1 after the first END-POINT.
    ''' </summary>
    Protected PointDefined As Int16 = 0
    ''' <summary>
    ''' Becomes 1 once CPoint is filled; from then on every further CENTRE-POINT goes to
    ''' General.AddElbow instead of overwriting CPoint.
    ''' </summary>
    Protected CPointDefined As Int16 = 0 'Centre point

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
    Protected ComType As String = "EL"
    Protected ComId As String = ""
    ''' <summary>
    ''' Field initialisers run at construction, so PipeSpec and SegId take whatever General holds
    ''' when this object is created, not when it is written.
    ''' </summary>
    Protected PipeSpec As String = General.PipeLineRef
    Protected Code As String = "CODE0"
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    ''' <summary>
    ''' VB converts the Integer 0 to the string "0", which is what Write outputs while it is
    ''' unchanged.
    ''' </summary>
    Protected SymbolId As String = 0
    Protected SegId As String = General.LoadSegId
    Protected Arrive As Integer 'Connected Node Number
    Protected Leave As Integer
    Protected TanIP As Integer
    Protected Material As String
    Protected BendRadius As Double
    Protected BendAng As Double = 0.0
    Protected MiterJ As Double = 0.0
    Protected MiterL As Double = 0.0
    Protected ItemCode As String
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
    Public Property valCPoint() As Position
        Get
            Return CPoint
        End Get
        Set(ByVal value As Position)
            CPoint = value
        End Set
    End Property
    ''' <summary>
    ''' Each call handles one line and one keyword, so line order matters only for END-POINT and
    ''' CENTRE-POINT.
    ''' </summary>
    Public Sub Read(ByVal LineInfo As String) 'Reads the Paragraph containing the following info
        '             END-POINT     3810     -5055         0   0           1   1
        '             CENTRE-POINT  2855      270      4000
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
                ' With no Else, the first END-POINT fills P1 and also falls through to fill P2, so
                ' P2 equals P1 until a later END-POINT replaces it, and the last one read wins.
                ' s(4) is read here without a length check.
                If (PointDefined = 0) Then 'First Point Yet to be defined
                    P1.x = General.Decode_double(s(1))
                    P1.y = General.Decode_double(s(2))
                    P1.z = General.Decode_double(s(3))
                    NS1 = General.decode_ns(s(4))
                    If (s.Length > 5) Then Conn1 = s(5)
                    PointDefined += 1
                End If
                P2.x = General.Decode_double(s(1))
                P2.y = General.Decode_double(s(2))
                P2.z = General.Decode_double(s(3))
                NS2 = General.decode_ns(s(4))
                If (s.Length > 5) Then Conn2 = s(5)
            Case "CENTRE-POINT"
                ' Only the first CENTRE-POINT becomes CPoint; each later one builds a new Position
                ' and hands it to General.AddElbow.
                If (CPointDefined = 1) Then 'Existing Elbow
                    Dim CEN1 As New Position
                    CEN1.x = General.Decode_double(s(1))
                    CEN1.y = General.Decode_double(s(2))
                    CEN1.z = General.Decode_double(s(3))

                    'Write Elbow for the Current one
                    General.AddElbow(CEN1) 'Add ELbow to be processed
                Else
                    CPoint.x = General.Decode_double(s(1))
                    CPoint.y = General.Decode_double(s(2))
                    CPoint.z = General.Decode_double(s(3))
                    CPointDefined += 1
                End If
            Case General.ODIA1
                ' If s(1) is not a number, TryParse leaves Od1 at 0; otherwise it is re-read
                ' through Decode_double. Both ends share the diameter, and a later line replaces
                ' it.
                If (Double.TryParse(s(1), Od1)) Then Od1 = General.Decode_double(s(1))
                Od2 = Od1
            Case General.WALLTHK1
                ' Same rule as the diameter: unparsable text gives 0, and Wtk2 mirrors Wtk1.
                If (Double.TryParse(s(1), Wtk1)) Then Wtk1 = General.Decode_double(s(1))
                Wtk2 = Wtk1
            Case "ANGLE"
                BendAng = General.Decode_Angle(s(1))
            Case "WEIGHT"
                DryWt = General.decode_weight(s(1))
            Case "BEND-RADIUS"
                BendRadius = General.Decode_double(s(1))
            Case "ITEM-CODE"
                ItemCode = s(1)
        End Select
    End Sub
    Public Sub AssignConns() 'Assign Connection numbers
        ' Only the centre point is allocated with True; its number becomes the third node on the
        ' component line.
        Arrive = General.AllocateNode(P1, False)
        Leave = General.AllocateNode(P2, False)
        TanIP = General.AllocateNode(CPoint, True)
    End Sub
    Public Sub Process() 'Process
        AssignConns()
        ComId = General.GenerateUniqueNumber
        Dim mat As String
        mat = General.GetMaterial(ItemCode) 'Get Item Code
        ' With no match, Material stays Nothing, which concatenates as an empty field in Write.
        If (mat <> "") Then Material = mat 'Assign Material Property if found
        ' Fallback chain: keep a non-zero BEND-RADIUS, else use General.GetRadius from the three
        ' points, else NS1. For example, BEND-RADIUS 1430 keeps 1430; with no such line, GetRadius
        ' returning 0 and NS1 = 400, the result is 400.
        If (BendRadius = 0) Then BendRadius = General.GetRadius(P1, P2, CPoint)
        If (BendRadius = 0) Then BendRadius = NS1
    End Sub
    ''' <summary>
    ''' The component line carries type, id, pipe spec, an empty reference, code and the arrive,
    ''' leave and centre nodes. It is followed by MPROP records keyed 1 (weights), 2 (bend), 3
    ''' (arrive end) and 4 (leave end); fields never set, such as MiterJ or WetWt, are written as 0.
    ''' </summary>
    Public Sub Write() 'Write in Neutral File
        'Write the Component Data
        General.Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave & "," & TanIP) 'No Component Detail Reference
        '                                          Ref-Num,Dryein ,WetWtin  ,Intfacein,Symbolid,radin,InsWtin
        'Write Component Material Properties
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & Radius & "," & InsulationWt)
        'Write Arrive Node
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",2," & BendRadius & "," & BendAng & "," & MiterJ & "," & MiterL)
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)
        'Write Leave Node
        General.Nfile.Write(General.MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & Od2 & "," & Conn2 & "," & Wtk2 & "," & Rating2 & "," & SegId)
    End Sub

End Class
