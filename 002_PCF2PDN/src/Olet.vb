''' <summary>
''' Models an olet branch fitting. Read fills the points, sizes, weight and item code from PCF
''' lines. Process turns P1 and P2 into node numbers and looks up the material, so the point lines
''' must be read first. Write then emits a PI component with three MPROP records, followed by a
''' second HA component on the centre node. Each CENTRE-POINT line also appends the point to the
''' shared OletCentrPnts array.
''' </summary>
Public Class Olet
    Public einx As Integer
    Protected P1 As New Position
    Protected P2 As New Position
    Protected PointDefined As Short = 0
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
    ''' <summary>
    ''' Field initialisers run at construction, so PipeSpec and SegId keep whatever PipeLineRef and
    ''' LoadSegId held when this Olet was created.
    ''' </summary>
    Protected PipeSpec As String = PipeLineRef
    Protected Code As String = "CODE0"
    Protected Arrive As Integer
    Protected Leave As Integer
    Protected Material As String
    Protected WetWt As Double = 0.0
    Protected IntenFacAtCen As Double = 0.0
    Protected Radius As Double = 0.0
    Protected InsulationWt As Double = 0.0
    Protected SymbolId As String = 0
    Protected SegId As String = LoadSegId
    Protected ItemCode As String

    Public Sub Read(ByVal LineInfo As String)

        Dim s() As String

        ' Split with no delimiter splits on spaces.
        s = Split(LineInfo)

        Select Case s(0)

            Case "CENTRE-POINT"   ' Co-ordinate of olet

                P1.x = Decode_double(s(1))
                P1.y = Decode_double(s(2))
                P1.z = Decode_double(s(3))

                OletCentrPntsCount = OletCentrPntsCount + 1

                ' The count is raised before the array is resized, so the new point lands at the
                ' last index.
                ReDim Preserve OletCentrPnts(OletCentrPntsCount)
                OletCentrPnts(OletCentrPntsCount) = P1

            Case "BRANCH1-POINT"  ' Co-ordinate of connection with pipeline

                P2.x = Decode_double(s(1))
                P2.y = Decode_double(s(2))
                P2.z = Decode_double(s(3))

                ' Only the branch-point line carries a nominal size, so both ends get it.
                NS2 = decode_ns(s(4))
                NS1 = NS2

            Case ODIA1 ' Diameter of olet

                ' If the value isn't numeric, TryParse leaves Od1 at 0. Otherwise it is re-read
                ' through Decode_double. The same holds for the next three cases.
                If Double.TryParse(s(1), Od1) Then Od1 = Decode_double(s(1))

            Case ODIA2
                If Double.TryParse(s(1), Od2) Then Od2 = Decode_double(s(1))

            Case WALLTHK1
                If Double.TryParse(s(1), Wtk1) Then Wtk1 = Decode_double(s(1))

            Case WALLTHK2
                If Double.TryParse(s(1), Wtk2) Then Wtk2 = Decode_double(s(1))

            Case "ITEM-CODE"
                ItemCode = s(1)

            Case "WEIGHT"
                DryWt = decode_weight(s(1))

            ' Any ComId read here is replaced in Process.
            Case "UNIQUE-COMPONENT-IDENTIFIER", "UCI"
                ComId = ToName(s(1))
        End Select


    End Sub

    Public Sub AssignConns()

        ' Arrive is the centre-point node and Leave is the branch-point node.
        Arrive = AllocateNode(P1, False)
        Leave = AllocateNode(P2, False)
    End Sub
    Public Sub Process()

        AssignConns()

        ComId = GenerateUniqueNumber()   ' unique number is derived from the info node 

        Dim itemMaterial As String = GetMaterial(ItemCode)

        ' When the lookup returns an empty string, Material keeps its earlier value.
        If itemMaterial <> "" Then
            Me.Material = itemMaterial
        End If


    End Sub

    Public Sub Write()
        ' Piping Component part
        Nfile.Write(ComType & "," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Leave)

        ' material

        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",1," & Material & "," & _
                    DryWt & "," & WetWt & "," & IntenFacAtCen & "," & SymbolId & "," & _
                    Radius & "," & InsulationWt)

        ' Branch1

        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",3," & NS1 & "," & Od1 & "," & _
                    Conn1 & "," & Wtk1 & "," & Rating1 & "," & SegId)

        ' Branch2

        Nfile.Write(MPROP & "," & ComType & "," & ComId & ",4," & NS2 & "," & _
                    Od2 & "," & Conn2 & "," & Wtk2 & "," & _
                    Rating2 & "," & SegId)

        ' A fresh number gives the HA record an id distinct from the PI record written above.
        ComId = GenerateUniqueNumber()

        ' Arrive is given as both ends, so this HA record sits only at the olet's centre node.
        Nfile.Write("HA," & ComId & "," & PipeSpec & ",," & Code & "," & Arrive & "," & Arrive & ",OLET")

        Nfile.Write(MPROP & ",HA," & ComId & ",1," & Material & _
                    "," & DryWt & ",99," & SymbolId) 'input 3 data

        Nfile.Write(MPROP & ",HA," & ComId & ",2,0,0,0,0,0,0") ' temp 0 , pressure 0

        Nfile.Write(MPROP & ",HA," & ComId & ",4,1,0,0,0,0,1") ' corrosion allow 1

    End Sub
End Class
