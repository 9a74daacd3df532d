' Converts one or more PCF piping files into a single neutral file, and holds the global state and
' helpers that the conversion shares. main splits a semicolon-separated command line, reads the
' list of PCF names, resets the globals with Initialize and loads attribute names from
' config_pcf.ini. It then reads every PCF through PcfFile, processes the elements and writes the
' neutral file: header and loads first, then elements, LNodes and nodes, and finally the log
' report. Elements, nodes, loads and material records live in arrays grown with ReDim Preserve,
' each paired with a count that is also its top index. The unit decoders convert raw values into
' the base units and also set Tolerance, which node matching depends on.
Option Strict Off
Option Explicit On
Imports PCF2PDN.Utility

Module General

    ''' <summary>
    ''' Set in main from the optional third command-line argument; Option Strict Off lets the string
    ''' convert to Double implicitly.
    ''' </summary>
    Public SpGravity As Double

    ''' <summary>
    ''' Selector values passed as SearchData to ReadMaterialInfo. Item_Code has no branch there, so
    ''' asking for it yields an empty string.
    ''' </summary>
    Public Enum MatInfo

        Item_Code = 1
        Type = 2
        Spec = 3
        Clas = 4
        Material = 5
        Grade = 6
        Schedule = 7

    End Enum

    '----------------------------------------------------------------------
    'Application Name
    '----------------------------------------------------------------------
    Public Product As String = "PCF-to-PDN"
    '----------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------
    'Path Information
    '------------------------------------------------------------------------------------------------------
    Public PCFFileNames(0) As String

    ''' <summary>
    ''' main derives this from the output path by changing its extension to .rpt.
    ''' </summary>
    Public LogFilename As String

    Public PcffilePath As String

    ''' <summary>
    ''' ReadConfigini looks for config_pcf.ini in App, the folder that holds the running executable.
    ''' </summary>
    Public assemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
    Public App As String = System.IO.Path.GetDirectoryName(assemblyPath)

    Public NfilePath As String
    '-----------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------
    'Files
    '------------------------------------------------------------------------------------------------------
    Public Pcf As New File
    ''' <summary>
    ''' The neutral output file; WriteHeaderInfo, PcfFile.Write and the node writers all write to it
    ''' while NFileWrite holds it open.
    ''' </summary>
    Public Nfile As New File

    Public LogFile As New File

    ''' <summary>
    ''' PCFRead reads the list file of PCF names. PcfFile is replaced with a new instance for each
    ''' PCF that is read.
    ''' </summary>
    Public PCFRead As New File
    Public PcfFile As New PcfFile
    '------------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------
    'Seggregated elements
    '------------------------------------------------------------------------------------------------------
    Public numelements As Integer
    ''' <summary>
    ''' The newest element is always at element(numelements); AddElbow and BreakPipe read and patch
    ''' it through that index.
    ''' </summary>
    Public element() As Element

    '------------------------------------------------------------------------------------------------------
    Public numnodes As Integer = 0
    ''' <summary>
    ''' CreateNode increments the count before it resizes, so nodes occupy indices 1 to numnodes and
    ''' slot 0 stays empty.
    ''' </summary>
    Public Nodes() As Nodes
    ''' <summary>
    ''' Reset by Initialize and emitted by WriteLNodes; numlnod is the top index used.
    ''' </summary>
    Public numlnod As Integer = 0
    Public LNodes() As LNodes

    '------------------------------------------------------------------------------------------------------
    'To init keys in Input Box.
    '------------------------------------------------------------------------------------------------------
    Public BaseUnits As String = "SI"

    ''' <summary>
    ''' Material records keyed by item code. numMtrl_Info is both the count and the highest index in
    ''' use.
    ''' </summary>
    Public Mtrl_Info() As Material_Info
    Public numMtrl_Info As Integer = 0

    Public LoadSegId As Double = 0
    ''' <summary>
    ''' Loads are stored from index 1 up to numloads, one for each distinct temperature/pressure
    ''' pair that AllocateLoad and AddPressure request.
    ''' </summary>
    Public Loads() As Loads
    Public numloads As Integer = 0
    '----------------------------------------------------------------------
    'Global Logging Work Array
    '----------------------------------------------------------------------
    Public ReturnElbow As Boolean = False
    ''' <summary>
    ''' Next node number to hand out. It starts at 10 and steps by NodeNoIncrement, so the numbers
    ''' that AllocateNode returns are labels, not array indices.
    ''' </summary>
    Public NodeNumber As Integer = 10
    Public NodeNoIncrement As Integer = 1
    '-----------------------------------------------------------------------------------------------------------------
    Public LineNumber As Integer = 1

    ''' <summary>
    ''' Log entries are stored as message and separator pairs. LogInx starts at 0 and grows by 2
    ''' before each pair is written, so the first pair lands at indices 1 and 2.
    ''' </summary>
    Public LogArr(0) As String
    Public LogInx As Short

    '-----------------------------------------------------------------------------------------------------
    Public Temperature As Double
    ''' <summary>
    ''' Incremented before every reseed in GenerateUniqueNumber, so each call uses a different seed.
    ''' </summary>
    Public RamDomSeed As Integer = 1

    '-----------------------------------------------------------------------------------------------------
    'Units
    '-----------------------------------------------------------------------------------------------------
    Public BoreUnits As String = "MM"
    Public CoordUnits As String = "MM"
    Public WtUnits As String = "KG"

    ''' <summary>
    ''' When True, decode_ns multiplies the bore by 0.0625 first. For example, "64" becomes 4 before
    ''' unit conversion.
    ''' </summary>
    Public IsInchSixtenths As Boolean = False
    Public InchSixtenths2Inch As Double = 0.0625

    Public CoOrdiUnits() As String = New String() {"MM", "INCH", "MM-HUNDREDTHS"}
    Public CoOrdConv() As Double = New Double() {1, 25.4, 0.01}
    ''' <summary>
    ''' Recomputed by Decode_double on every call from BaseUnits and CoordUnits.
    ''' </summary>
    Public CoOrdFactor As Double = 0
    '----------------------------------------------------------------------
    '  Pipe Tolerance
    '----------------------------------------------------------------------
    Public Tolerance As Double
    '-------------------------------------------------------------------------------------------------
    Public MLOAD As String = "MLOAD"
    Public MPROP As String = "MPROP"
    Public MLNOD As String = "LNOD"
    Public MNODE As String = "MNODE"
    Public PipeLineRef As String
    ''' <summary>
    ''' Both point lists and their counts are cleared by Initialize.
    ''' </summary>
    Public OletCentrPnts() As Position
    Public OletCentrPntsCount As Integer = 0
    Public SupportPnts() As Position
    Public SupportPntsCount As Integer = 0


    '----------------------------------------------------------------------------
    'config.ini variables
    '-----------------------------------------------------------------------------
    Public ODIA1 As String = "OUTER-DIAMETER1"
    Public ODIA2 As String = "OUTER-DIAMETER2"
    Public WALLTHK1 As String = "WALL-THICKNESS1"
    Public WALLTHK2 As String = "WALL-THICKNESS2"
    Public LAPJOINT_STUB_END As String = "FLANGE"

    '=================================================================
    ' ReadConfigini - Reads Config_pcf.ini file provided with PCF_PDN
    '=================================================================
    '=================================================================

    '-----------------------------------------------------------------------------------------------------------------
    'Reads the attribute names used for diameters, wall thicknesses and lap joint stub ends from the config_pcf.ini file
    '-----------------------------------------------------------------------------------------------------------------
    Public Sub ReadConfigini()
        ' Each line is scanned for the keys od1, od2, wtk1, wtk2 and lapjoint-stubend, matched
        ' case-insensitively anywhere in the line. The text after the first colon, up to any
        ' second colon, is uppercased and stored without trimming. For example, "od1:diam-a" sets
        ' ODIA1 to "DIAM-A", while "od1: x" gives " X". Later lines override earlier ones. Any
        ' failure, including a missing file, leaves the defaults and reports an error.
        Try
            Dim strtemp() As String
            Dim hfile As Integer
            Dim iniLine As String
            ' FreeFile returns a file number not currently in use by the VB file functions.
            hfile = FreeFile()
            Dim config_ini As String = App & "\config_pcf.ini"

            FileOpen(hfile, config_ini, OpenMode.Input, OpenAccess.Read)

            Do While Not EOF(hfile)
                iniLine = LineInput(hfile)

                If iniLine.ToLower.IndexOf("od1") <> -1 Then
                    strtemp = iniLine.Split(":"c)
                    ' A line without a colon splits into one part, so the default value is kept.
                    If UBound(strtemp) > 0 Then
                        ODIA1 = strtemp(1).ToUpper
                    End If
                End If
                If iniLine.ToLower.IndexOf("od2") <> -1 Then
                    strtemp = iniLine.Split(":"c)
                    If UBound(strtemp) > 0 Then
                        ODIA2 = strtemp(1).ToUpper
                    End If
                End If
                If iniLine.ToLower.IndexOf("wtk1") <> -1 Then
                    strtemp = iniLine.Split(":"c)
                    If UBound(strtemp) > 0 Then
                        WALLTHK1 = strtemp(1).ToUpper
                    End If
                End If
                If iniLine.ToLower.IndexOf("wtk2") <> -1 Then
                    strtemp = iniLine.Split(":"c)
                    If UBound(strtemp) > 0 Then
                        WALLTHK2 = strtemp(1).ToUpper
                    End If
                End If
                If iniLine.ToLower.IndexOf("lapjoint-stubend") <> -1 Then
                    strtemp = iniLine.Split(":"c)
                    If UBound(strtemp) > 0 Then
                        LAPJOINT_STUB_END = strtemp(1).ToUpper
                    End If
                End If
            Loop
            FileClose(hfile)
        Catch ex As Exception
            ' ShowError also records the message in the log array, so it appears in the .rpt
            ' report.
            ShowError("Config_pcf.ini is NOT read properly or NOT available.")
        End Try
    End Sub


    '*****************************************************************************************************
    'Utility Routines
    '*****************************************************************************************************
    '=================================================================================================
    ' General Utility API for Material Information   
    '=================================================================================================
    '-----------------------------------------------------------------------------------------------------------------
    'Assign data to the Material Information Structure/Array
    '-----------------------------------------------------------------------------------------------------------------
    Public Sub AllocateMaterialInfo(ByVal Icode As String)

        ' Appends one record and fills only its item code; callers set the other fields through
        ' Mtrl_Info(numMtrl_Info) right after this call.
        numMtrl_Info = numMtrl_Info + 1
        ReDim Preserve Mtrl_Info(numMtrl_Info)
        Mtrl_Info(numMtrl_Info) = New Material_Info
        Mtrl_Info(numMtrl_Info).Item_Code = Icode
    End Sub

    '-----------------------------------------------------------------------------------------------------------------
    'Retrieve the material grade
    '-----------------------------------------------------------------------------------------------------------------
    Public Function GetMaterial(ByVal Icode As String) As String

        ' Shortcut that asks ReadMaterialInfo for the Material field.
        GetMaterial = ReadMaterialInfo(Icode, MatInfo.Material)

    End Function

    '----------------------------------------------------------------------
    'Read the Material in the Material Structure/Array
    '----------------------------------------------------------------------
    Public Function ReadMaterialInfo(ByVal Icode As String, ByVal SearchData As Integer) As String

        Dim index As Integer

        ' Linear search in which the first record with a matching item code wins, so later
        ' duplicates are never returned. An unknown code or selector falls through to the empty
        ' string.
        For index = 1 To numMtrl_Info
            If Mtrl_Info(index).Item_Code = Icode Then
                Select Case SearchData
                    Case MatInfo.Type
                        Return Mtrl_Info(index).Type
                    Case MatInfo.Spec
                        Return Mtrl_Info(index).Spec
                    Case MatInfo.Clas
                        Return Mtrl_Info(index).Clas
                    Case MatInfo.Material
                        Return Mtrl_Info(index).Material
                    Case MatInfo.Grade
                        Return Mtrl_Info(index).Grade
                    Case MatInfo.Schedule
                        Return Mtrl_Info(index).Schedule
                End Select
            End If
        Next
        Return ""   'If not found return ""
    End Function


    '*********************************************************************************************
    '********************************************************************************************

    '----------------------------------------------------------------------
    'Returns LoadSegId if exists in the Load Array for the Tempearture
    '----------------------------------------------------------------------
    Public Function GetLoadSeg(ByVal Temp As Double) As Double
        ' Returns the SegId of the first load whose T3 equals Temp exactly. A result of 0 means
        ' not found, so callers cannot tell that apart from a SegId of 0.
        Dim index As Integer

        If numloads = 0 Then
            Return 0
        End If

        For index = 1 To numloads
            If Loads(index).T3 = Temp Then
                Return Loads(index).SegId
            End If
        Next index
        Return 0
    End Function

    '----------------------------------------------------------------------
    'Returns the LoadInx if exists in the Load Array for the Temperature
    '----------------------------------------------------------------------
    Public Function GetLoadInx(ByVal Temp As Double) As Integer
        ' Same search as GetLoadSeg but returns the 1-based array position, with 0 meaning no
        ' match.
        Dim index As Integer

        If numloads = 0 Then
            Return 0
        End If

        For index = 1 To numloads
            If Loads(index).T3 = Temp Then
                Return index
            End If
        Next index
        Return 0
    End Function

    '----------------------------------------------------------------------
    'Creates Load, If not exists in the Load Array for the Temperature
    '----------------------------------------------------------------------
    Public Sub Createload(ByVal Temp As Double)

        ' Appends a load with all three temperature fields set to Temp. It also makes Temp the
        ' current Temperature, which AddPressure uses to find the load to attach a pressure to.
        numloads = numloads + 1
        ReDim Preserve Loads(numloads)
        Loads(numloads) = New Loads
        Loads(numloads).T3 = Temp
        Loads(numloads).T5 = Temp
        Loads(numloads).T6 = Temp

        Loads(numloads).GenerateSegId()
        Temperature = Temp
    End Sub

    '----------------------------------------------------------------------
    'Allocates Load in the Load Array for the Temperature
    '----------------------------------------------------------------------
    Public Function AllocateLoad(ByVal Temp As Double) As Double


        ' Returns the segment id for a temperature and creates the load only when none exists. For
        ' example, calling it twice with 150 returns the same SegId, and a later call with 200
        ' appends a second load.
        Dim Sg As Double

        ' With an empty array the first load is created here, so the lookup below finds it and
        ' does not create it again.
        If numloads = 0 Then
            Createload(Temp)
        End If


        Sg = GetLoadSeg(Temp)

        ' Option Strict Off lets the Double act as a condition: any nonzero SegId counts as found.
        If Sg Then
            Return Sg
        End If

        Createload(Temp)
        Return Loads(numloads).SegId
    End Function

    '----------------------------------------------------------------------
    'Adds Pressure for the Load or Createst a Load
    '----------------------------------------------------------------------
    Public Function AddPressure(ByVal Pressure As Double) As Double

        Dim Inx As Integer = 0

        ' Attaches a pressure to the load for the current Temperature, which is the temperature of
        ' the load created last.
        If numloads = 0 Then 'if no loads allocated assume ambient Temperature
            Createload(0)
        End If

        Inx = GetLoadInx(Temperature)

        ' A load whose pressure is unset (0) or already equal is filled in and reused. Any other
        ' pressure appends a new load at the same temperature. For example, at 150 with P3 = 0,
        ' AddPressure(10) fills that load, and a later AddPressure(12) creates a new 150/12 load.
        If Inx <> 0 And (Loads(Inx).P3 = 0 Or Loads(Inx).P3 = Pressure) Then
            Loads(Inx).P3 = Pressure
            Loads(Inx).P5 = Pressure
            Loads(Inx).P6 = Pressure

            AddPressure = Loads(Inx).SegId
        Else
            Createload(Temperature)
            Loads(numloads).P3 = Pressure
            Loads(numloads).P5 = Pressure
            Loads(numloads).P6 = Pressure
            AddPressure = Loads(numloads).SegId
        End If
    End Function

    '----------------------------------------------------------------------
    '  Generate Unique Number based on a running seed..
    '----------------------------------------------------------------------
    Public Function GenerateUniqueNumber() As Double

        ' The seed sequence is fixed, so the same calls give the same numbers on every run. Rnd
        ' returns a value in [0, 1), so results fall in [100000000, 200000000).
        RamDomSeed = RamDomSeed + 1
        Randomize(10000000 + RamDomSeed)

        GenerateUniqueNumber = Int(100000000 * Rnd() + 100000000)
    End Function

    '----------------------------------------------------------------------
    'GetNodeIndex - Returns indexes of the node
    '----------------------------------------------------------------------
    Public Function GetNodeIndex(ByVal pos As Position, Optional ByVal ElbowCentre As Boolean = False) As Integer
        ' Returns the node number (the Index field) of the first stored node within Tolerance of
        ' pos, measured as straight-line distance. For example, with Tolerance 5, a node at
        ' (0,0,0) matches pos (3,4,0) at distance exactly 5. ElbowCentre forces a 0 result, so the
        ' caller always gets a new node for an elbow centre.
        Dim index As Integer

        If ElbowCentre = True Then
            Return 0
        End If

        If numnodes = 0 Then
            Return 0
        End If

        For index = 1 To numnodes
            Dim Dist As Double = Math.Sqrt((pos.x - Nodes(index).Pos.x) ^ 2 + (pos.y - Nodes(index).Pos.y) ^ 2 + (pos.z - Nodes(index).Pos.z) ^ 2)
            If Dist <= Tolerance Then
                Return Nodes(index).Index
            End If
        Next index
        Return 0
    End Function
    '----------------------------------------------------------------------
    'Create a Node
    '----------------------------------------------------------------------
    Public Sub CreateNode()
        ' Appends an empty node. The caller fills it at Nodes(numnodes).
        numnodes = numnodes + 1
        ReDim Preserve Nodes(numnodes)
        Nodes(numnodes) = New Nodes
    End Sub

    '----------------------------------------------------------------------
    'Allocates Node to the Node Array
    'Returns the index of the Node
    '----------------------------------------------------------------------
    Public Function AllocateNode(ByVal pos As Position, Optional ByVal ElbowCentre As Boolean = False) As Integer

        ' Reuses the number of a node that coincides with pos, or creates a node with the next
        ' number. Starting from the reset state, the first new node gets 10 and the next new one
        ' gets 11.
        Dim Inx As Integer = 0
        Dim Nnum As Integer = 0


        Inx = GetNodeIndex(pos, ElbowCentre)

        If Inx Then
            Return Inx
        End If

        Nnum = NodeNumber
        NodeNumber = NodeNumber + NodeNoIncrement

        CreateNode()

        Nodes(numnodes).Process(Nnum, pos)
        Return Nnum
    End Function

    '----------------------------------------------------------------------
    'Allocates Ball Nodes which have no co ordinates. These are Spleclial type nodes.
    'Returns the index of the Node
    '----------------------------------------------------------------------
    Public Function AllocateBallNode(ByVal pos As Position) As Integer

        ' Skips the coincidence check, so a new node is created even when one already exists at
        ' pos.
        Dim Nnum As Integer = 0


        Nnum = NodeNumber
        NodeNumber = NodeNumber + NodeNoIncrement

        CreateNode()

        Nodes(numnodes).Process(Nnum, pos)
        Return Nnum
    End Function

    '----------------------------------------------------------------------
    'Write the Headers in the Neutral File
    '----------------------------------------------------------------------
    Public Sub WriteHeaderInfo(ByVal PcfFileName As String, ByVal NeuFilename As String)

        ' The time and date fields are written without zero padding, for example 9:5:3 for
        ' 09:05:03.
        Dim dat As Date
        dat = Date.Now

        Nfile.Write("! Model Design File : " & PcfFileName)
        Nfile.Write("! Line name(s)      : " & NeuFilename)
        Nfile.Write("Date                : " & dat.Hour & ":" & dat.Minute & ":" & dat.Second & " " & _
                    dat.Day & " " & dat.Month & " " & dat.Year)
        Nfile.Write("PCF-to-PDN Translator Copy Right 2008")
        ' The UNITS record follows BaseUnits: ENGLISH gives inches and pounds, and anything else
        ' gives millimetres and kilograms.
        If BaseUnits = "ENGLISH" Then
            Nfile.Write("UNITS, IN, LB")
        Else
            Nfile.Write("UNITS, MM, KG")
        End If

        Nfile.Write("VENDOR, Northwind Piping Solutions,")
        Nfile.Write("DRAW," & PcfFileName & "," & NeuFilename)
        ' Load records are written between the DRAW and CODE records.
        WriteLoads()

        Nfile.Write("CODE,CODE0,Default")

    End Sub

    '----------------------------------------------------------------------
    'Write all the Loads in the Neutral File
    '----------------------------------------------------------------------
    Public Sub WriteLoads()

        Dim Index As Integer

        ' Guarantees at least one load record, created at temperature 0, even when the PCF
        ' supplied none.
        If numloads = 0 Then 'if no loads allocated assume ambient Temperature
            AllocateLoad(0)
        End If

        For Index = 1 To numloads
            Loads(Index).write()
        Next Index
    End Sub
    '----------------------------------------------------------------------
    'Writes the node to the Neutral File
    '----------------------------------------------------------------------
    Public Sub WriteNodes()

        Dim Index As Integer

        ' Nodes are written in creation order, which is ascending node number when the increment
        ' is positive.
        For Index = 1 To numnodes
            Nodes(Index).write()
        Next Index
    End Sub

    '---------------------------------------------------------------------------------------
    'Write Lnodes
    ' Support Node is some times Part of Branch A' and Centroid is repeated 
    ' in BRANCH B' which results to error in CAEPIPE
    ' Hence LNOD are dynamically allocated and at the end repeated LNODs shall be 
    ' assigned to one Support Node.
    '---------------------------------------------------------------------------------------
    Public Sub WriteLNodes()

        Dim Index As Integer

        For Index = 1 To numlnod
            LNodes(Index).write()
        Next Index
    End Sub


    '************************************************************************************************
    '' Initialize - Initializes the global variables
    '***********************************************************************************************
    Public Sub Initialize()

        ' Node numbering restarts at 10. Temperature, RamDomSeed, ReturnElbow and the log array
        ' are not reset here.
        NodeNumber = 10
        NodeNoIncrement = 1

        numelements = 0
        ' Setting arrays to Nothing is enough, because the first ReDim Preserve on a Nothing array
        ' creates a new array.
        element = Nothing

        numloads = 0
        Loads = Nothing

        numnodes = 0
        Nodes = Nothing

        Mtrl_Info = Nothing

        LoadSegId = 0

        numMtrl_Info = -1

        OletCentrPntsCount = 0
        OletCentrPnts = Nothing

        SupportPntsCount = 0
        SupportPnts = Nothing

        LNodes = Nothing
        numlnod = 0

    End Sub

    '---------------------------------------------------------------------------
    ' ToSingleBlank - Extracts a String with single blank
    Public Function ToSingleBlank(ByVal Str As String) As String
        ' Removes tabs and collapses each run of spaces into one space. For example, "A   B"
        ' becomes "A B": the first space is kept, the inner loop skips to 'B', and 'B' is then
        ' appended.
        Dim Inx As Integer
        Dim Ch As Char
        Dim BStr As String

        BStr = ""

        ' Trimming first means the string cannot end in a space, so the inner loop always stops on
        ' a character before the end of the string.
        Str = Str.Trim()

        For Inx = 0 To Str.Length - 1
            Ch = Str.Substring(Inx, 1)

            If Ch = vbTab Then
                Continue For
            ElseIf Ch = " " Then
                BStr = BStr + Ch

                While Ch = " "
                    Inx = Inx + 1
                    Ch = Str.Substring(Inx, 1)
                End While
            End If
            BStr = BStr + Ch

        Next

        Return BStr
    End Function
    '----------------------------------------------------------------------------
    'Utility Function Removes unvanted Characters and return valid name
    '----------------------------------------------------------------------------
    Public Function ToName(ByVal Str As String) As String
        ' Keeps only letters and digits. For example, "LINE-01/A" becomes "LINE01A".
        Dim Inx As Integer
        Dim Ch As Char
        Dim BStr As String

        BStr = ""

        For Inx = 0 To Str.Length - 1
            Ch = Str.Substring(Inx, 1)

            If Char.IsLetterOrDigit(Ch) Then
                BStr = BStr + Ch
            End If
        Next
        Return BStr
    End Function

    '---------------------------------------------------------------------------
    'Extracts a File Name from a complete Path
    '---------------------------------------------------------------------------
    Public Function ToFileName(ByVal Path As String) As String

        ' Strips the folder and the last extension. For example, "C:\Out\Line1.N" becomes "Line1".
        ' The name must contain a dot after the last backslash, or the second Substring call
        ' throws.
        Dim FileTitle As String
        FileTitle = Path.Substring(Path.LastIndexOf("\") + 1)
        FileTitle = FileTitle.Substring(0, FileTitle.LastIndexOf("."))
        Return FileTitle
    End Function

    ''' <summary>
    ''' Converts a coordinate string into base units and sets Tolerance on every call. In SI with
    ''' INCH, "10" gives 254. In SI with MM-HUNDREDTHS, "12345" gives 123.45. In ENGLISH with MM,
    ''' "254" gives 10. For any other BaseUnits, the previous factor and tolerance stay in place.
    ''' </summary>
    Public Function Decode_double(ByVal x As String) As Double

        If BaseUnits = "ENGLISH" Then
            CoOrdFactor = 1
            If CoordUnits = "MM" Or CoordUnits = "MM-HUNDREDTHS" Then
                CoOrdFactor = 1 / 25.4
            End If
            If CoordUnits = "MM-HUNDREDTHS" Then CoOrdFactor = 0.01 / 25.4
            Tolerance = 0.2
        End If

        If BaseUnits = "SI" Then
            CoOrdFactor = 1
            If CoordUnits = "INCH" Then
                CoOrdFactor = 25.4
            End If
            If CoordUnits = "MM-HUNDREDTHS" Then CoOrdFactor = 0.01
            Tolerance = 5
        End If

        Decode_double = CoOrdFactor * Convert.ToDouble(x)
    End Function

    '---------------------------------------------------------------------------------
    'Conver the Units
    Public Function Decode_force(ByVal x As String) As Double
        ' Forces and moments are only parsed; the factor of 1 leaves their units unchanged.
        Decode_force = 1 * Convert.ToDouble(x)
    End Function

    Public Function Decode_moment(ByVal x As String) As Double
        Decode_moment = 1 * Convert.ToDouble(x)
    End Function

    '-------------------------------------------------------------------------------------
    Public Function decode_weight(ByVal x As String) As Double

        ' fac starts at 0, so an unrecognised BaseUnits makes every weight 0. ENGLISH with KG
        ' multiplies by 2.20462, and SI with LB divides by it.
        Dim fac As Double

        If BaseUnits = "ENGLISH" Then
            fac = 1
            If WtUnits = "KG" Then
                fac = 2.20462
            End If
        End If

        If BaseUnits = "SI" Then
            fac = 1
            If WtUnits = "LB" Then
                fac = 1 / 2.20462
            End If
        End If

        decode_weight = fac * Convert.ToDouble(x)
    End Function

    '--------------------------------------------------------------------------------
    Public Function decode_ns(ByVal x As String) As Double

        Dim fac As Double

        ' Under Option Strict Off the product is converted back into the string x and parsed again
        ' below. For example, "64" sixteenths becomes "4", which in SI with BoreUnits "IN" gives
        ' 101.6.
        If IsInchSixtenths Then
            x = InchSixtenths2Inch * Convert.ToDouble(x)
        End If
        ' Bore units are compared against "IN", whereas coordinates use "INCH". Any unrecognised
        ' BaseUnits leaves fac at 0.
        If BaseUnits = "ENGLISH" Then
            fac = 1
            If BoreUnits = "MM" Then
                fac = 1 / 25.4
            End If
        End If

        If BaseUnits = "SI" Then
            fac = 1
            If BoreUnits = "IN" Then
                fac = 25.4
            End If
        End If
        decode_ns = fac * Convert.ToDouble(x)
    End Function

    '-------------------------------------------------------------------------
    Public Function Decode_Angle(ByVal x As String) As Double
        ' The angle is read in hundredths of a degree. For example, "9000" gives 90.
        Decode_Angle = Convert.ToDouble(x) / 100
    End Function

    '-------------------------------------------------------------------------
    ' Find the radius of curvature
    '-------------------------------------------------------------------------
    Public Function GetRadius(ByVal P1 As Position, ByVal p2 As Position, ByVal p3 As Position) As Double

        ' P1 and p2 are the bend ends and p3 is the corner where their tangents meet. Ve1 points
        ' along the incoming tangent and Ve2 against the outgoing one, so Theta is 180 degrees
        ' minus the deflection. Tangent length times tan(Theta/2) then equals the bend radius. For
        ' example, with a 60-degree deflection, Theta is 120 degrees, and a tangent length of
        ' 57.74 gives 57.74 × tan(60°) = 100.
        Dim Ve1 As Vector = New Vector
        Dim Ve2 As Vector = New Vector
        Dim DOT As Double
        Dim D1 As Double
        Dim D2 As Double
        Dim Theta As Double
        Dim L1 As Double
        Dim L2 As Double
        Dim L As Double

        D1 = GetDistance(P1, p3)
        D2 = GetDistance(p2, p3)

        ' Guards the divisions below when P1 or p2 coincides with p3.
        If D1 < 0.001 Or D2 < 0.001 Then Return 0

        Ve1.x = (p3.x - P1.x) / D1
        Ve1.y = (p3.y - P1.y) / D1
        Ve1.z = (p3.z - P1.z) / D1

        Ve2.x = (p3.x - p2.x) / D2
        Ve2.y = (p3.y - p2.y) / D2
        Ve2.z = (p3.z - p2.z) / D2

        DOT = GetDotProduct(Ve1, Ve2)

        ' Rounding can push the dot product of unit vectors slightly past ±1, where Acos returns
        ' NaN.
        If DOT < -1 Then DOT = -1
        If DOT > 1 Then DOT = 1
        Theta = Math.Acos(DOT)

        L1 = D1 * Math.Tan(Theta / 2)
        L2 = D2 * Math.Tan(Theta / 2)
        L = L2
        ' When the two tangent lengths differ, the smaller radius is used.
        If L1 < L2 Then L = L1

        ' Truncates toward negative infinity to hundredths. For example, 100.129 becomes 100.12.
        Return Math.Floor(L * 100) / 100
    End Function
    '-------------------------------------------------------------------------
    'GetMagnitude - Calculates the Magnitude of a Vector
    '-------------------------------------------------------------------------
    Public Function GetMagnitude(ByVal V As Vector) As Double

        GetMagnitude = Math.Sqrt(V.x ^ 2 + V.y ^ 2 + V.z ^ 2)
    End Function
    '-------------------------------------------------------------------------
    'GetDistance Calculates the DisTance between Two Positions
    '-------------------------------------------------------------------------
    Public Function GetDistance(ByVal p1 As Position, ByVal p2 As Position) As Double

        ' Straight-line distance between two points.
        GetDistance = Math.Sqrt((p1.x - p2.x) ^ 2 + (p1.y - p2.y) ^ 2 + (p1.z - p2.z) ^ 2)

    End Function

    '-------------------------------------------------------------------------
    'GetDotProduct Calculates the Dot Product of the two Vectors given
    '-------------------------------------------------------------------------
    Public Function GetDotProduct(ByVal V1 As Vector, ByVal V2 As Vector) As Double

        GetDotProduct = V1.x * V2.x + V1.y * V2.y + V1.z * V2.z
    End Function

    '------------------------------------------------------------------------------------
    ' AddElbow makes an addtional Elbow for coordinates larger than 720 bendra
    '------------------------------------------------------------------------------------
    Public Sub AddElbow(ByVal CPnt2 As Position)
        ' Splits the newest bend in two. The original bend now ends at the midpoint between its
        ' centre point and CPnt2. The new bend runs from that midpoint to the original end, with
        ' CPnt2 as its centre.
        Dim P1 As Position
        Dim P2 As Position
        Dim CP1 As Position
        Dim PMid As Position

        ' The ends and centre must be captured before CreateNewElobow, because afterwards
        ' element(numelements) refers to the new bend.
        P1 = element(numelements).pEtype.valp1
        P2 = element(numelements).pEtype.valP2
        CP1 = element(numelements).pEtype.valcpoint
        PMid = MidPoint(CP1, CPnt2)
        CreateNewElobow()
        element(numelements - 1).pEtype.valP2 = PMid
        element(numelements).pEtype.valP1 = PMid
        element(numelements).pEtype.valCpoint = CPnt2
        element(numelements).pEtype.valP2 = P2
    End Sub
    '----------------------------------------------------------------------
    'Create New Seggregated Bend Element
    '--------------------------------------------------------------------
    Public Sub CreateNewElobow()

        ' Appends the new bend through PcfFile and flags that two elements now stand for the one
        ' bend.
        PcfFile.AllocateElement(ElementDef.Bend)
        ReturnElbow = True     'Return two elements
    End Sub

    'Mid Point of two Positions
    '-------------------------------------------------------------------
    Public Function MidPoint(ByVal P1 As Position, ByVal P2 As Position) As Position

        MidPoint = New Position()
        MidPoint.x = (P1.x + P2.x) / 2
        MidPoint.y = (P1.y + P2.y) / 2
        MidPoint.z = (P1.z + P2.z) / 2
    End Function
    '-------------------------------------------------------------------
    ' BreakPipe makes an addtional Pipe at the Component  and Components are treated as Points.
    '-------------------------------------------------------------------
    Public Sub BreakPipe(ByVal Inx As Integer, ByVal Cpnt As Position)

        'Add a Pipe Element
        PcfFile.AllocateElement(ElementDef.Pipe)
        ' Splits pipe Inx at Cpnt. The appended pipe copies its properties, so it keeps the
        ' original far end. For example, pipe (0,0,0)-(1000,0,0) split at (400,0,0) becomes 0-400
        ' and 400-1000.
        Dim ep As Pipe = element(Inx).pEtype

        element(numelements).pEtype.copy(ep)

        ' The element index is reassigned after the copy so the new pipe carries its own position
        ' in the array.
        element(numelements).pEtype.einx = numelements
        element(Inx).pEtype.valp2 = Cpnt
        element(numelements).pEtype.valp1 = Cpnt
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    ' angle_between_vector - Returns the angle between the two vectors provided as arguments.
    '-------------------------------------------------------------------------------------------------------------
    Public Function angle_between_vector(ByVal v1 As Vector, ByVal v2 As Vector) As Double
        Dim m1 As Double
        Dim m2 As Double
        Dim dprod As Double

        ' Returns the angle in radians, from the dot product divided by both magnitudes.
        dprod = v1.x * v2.x + v1.y * v2.y + v1.z * v2.z
        m1 = System.Math.Sqrt(v1.x * v1.x + v1.y * v1.y + v1.z * v1.z)
        m2 = System.Math.Sqrt(v2.x * v2.x + v2.y * v2.y + v2.z * v2.z)

        ' Rounding can push the cosine of parallel vectors just above 1, where Acos returns NaN.
        angle_between_vector = System.Math.Acos(Math.Max(-1.0, Math.Min(1.0, dprod / (m1 * m2))))

    End Function
    '-------------------------------------------------------------------------------------------------------------


    '-------------------------------------------------------------------------------------------------------------
    ' PointOnLine - Checks whether point Cp lies on the Line defined by P1 and P2
    '-------------------------------------------------------------------------------------------------------------
    Public Function PointOnLine(ByVal P1 As Position, ByVal P2 As Position, ByVal Cp As Position) As Boolean

        ' True when Cp lies on the ray from P1 through P2, within 0.0001 radians, and strictly
        ' nearer to P1 than P2 is. For example, with P1 at the origin and P2 = (100,0,0), Cp =
        ' (40,0,0) is True, while Cp = (100,0,0) is False because D1 equals D2. A Cp that
        ' coincides with P1 returns False. P1 and P2 must differ, since D2 is used as a divisor.
        Dim Ve1 As Vector = New Vector
        Dim Ve2 As Vector = New Vector
        Dim D1 As Double
        Dim D2 As Double

        D1 = GetDistance(P1, Cp)
        If D1 < 0.001 Then Return False


        D2 = GetDistance(P1, P2)


        Ve1.x = (P1.x - Cp.x) / D1
        Ve1.y = (P1.y - Cp.y) / D1
        Ve1.z = (P1.z - Cp.z) / D1


        Ve2.x = (P1.x - P2.x) / D2
        Ve2.y = (P1.y - P2.y) / D2
        Ve2.z = (P1.z - P2.z) / D2

        If angle_between_vector(Ve1, Ve2) <= 0.0001 Then
            If D1 < D2 Then
                Return True
            End If
        End If
        Return False

    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' PointOnPipe - Checks whether point Cp lies on the Pipe defined by P1 and P2
    '-------------------------------------------------------------------------------------------------------------
    Public Function PointOnPipe(ByVal P1 As Position, ByVal P2 As Position, ByVal Cp As Position) As Boolean
        Dim diffx As Double
        Dim diffy As Double
        Dim diffz As Double
        Dim dis As Double
        Dim cosx As Double
        Dim cosy As Double
        Dim cosz As Double

        ' The box test rejects points beyond either end before the direction test runs.
        If InBetweenPoints(P1, P2, Cp) = False Then
            Return False
        End If

        dis = Math.Sqrt((P2.x - P1.x) ^ 2 + (P2.y - P1.y) ^ 2 + (P2.z - P1.z) ^ 2)

        cosx = (P2.x - P1.x) / dis
        cosy = (P2.y - P1.y) / dis
        cosz = (P2.z - P1.z) / dis

        diffx = Cp.x - P1.x
        diffy = Cp.y - P1.y
        diffz = Cp.z - P1.z

        ' Tests collinearity with two cross-product terms and exact floating-point equality, with
        ' no tolerance. For a pipe along x, the first term requires diffy to be 0 and the second
        ' reduces to 0 = 0. An offset in z is excluded by the flat bounding box instead.
        If (diffx * cosy = diffy * cosx) And (diffz * cosy = diffy * cosz) Then
            Return True
        Else
            Return False
        End If
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' InBetweenPoints - Checks whether point Cp lies inbetween the Line defined by P1 and P2
    '-------------------------------------------------------------------------------------------------------------
    Public Function InBetweenPoints(ByVal P1 As Position, ByVal P2 As Position, ByVal Cp As Position) As Boolean


        ' Cp must lie inside the box that P1 and P2 span, edges included, so a pipe along one axis has
        ' a flat box.
        If Cp.x >= Math.Min(P1.x, P2.x) And Cp.x <= Math.Max(P1.x, P2.x) And _
           Cp.y >= Math.Min(P1.y, P2.y) And Cp.y <= Math.Max(P1.y, P2.y) And _
           Cp.z >= Math.Min(P1.z, P2.z) And Cp.z <= Math.Max(P1.z, P2.z) Then
            Return True
        Else
            Return False
        End If
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' RemoveElement - Removes the element with position "index" from an array
    '  and returns the array
    '-------------------------------------------------------------------------------------------------------------
    Public Function RemoveElement(ByVal Arr() As Position, ByVal index As Integer) As Position()
        ' Treats the array as 1-based: it copies Arr(1) onward into TempArr(1) onward, skipping
        ' position index, so the result is one slot shorter with slot 0 left empty. For example,
        ' slots 0..3 with index 2 give slots 0..2 holding Arr(1) and Arr(3). An out-of-range index
        ' returns an empty array of that shorter length.
        Dim TempArr() As Position = New Position(Arr.Length - 2) {}
        Dim count As Integer

        If index < 0 Or index >= Arr.Length Then
            Return TempArr
        End If

        ReDim Preserve TempArr(Arr.Length - 2)
        Dim i As Integer = 1
        count = 1
        While i <= TempArr.Length - 1

            If count <> index Then
                TempArr(i) = Arr(count)
                i = i + 1
            End If
            count = count + 1

        End While
        Return TempArr
    End Function


    '-------------------------------------------------------------------------------------------------------------
    'AppendLogArr - Gets the Hys logged
    '-------------------------------------------------------------------------------------------------------------
    Public Sub AppendLogArr(ByVal msg As String)
        Dim Inx As Integer

        ' Before the first message for a PCF, a header naming the current Pcf.FileName is added
        ' once. Each file therefore gets its own header the first time it logs something.
        Inx = Array.IndexOf(LogArr, "Issues in PCF File: " & Pcf.FileName)
        If Inx = -1 Then
            LogInx = LogInx + 2
            ReDim Preserve LogArr(LogInx)
            LogArr(LogInx - 1) = "Issues in PCF File: " & Pcf.FileName
            LogArr(LogInx) = "-------------------------------------------------------- "
        End If

        ' A message already present anywhere in the log is not added again, even under a later
        ' file's header.
        Inx = Array.IndexOf(LogArr, msg)
        If Inx = -1 Then
            LogInx = LogInx + 2
            ReDim Preserve LogArr(LogInx)
            LogArr(LogInx - 1) = msg
            LogArr(LogInx) = "-------------------------------------------------------- "
        End If
    End Sub

    '-------------------------------------------------------------------------
    'ShowError - Message Box is displayed
    '-------------------------------------------------------------------------
    Public Sub ShowError(ByVal msg As String)
        ' Shows a modal error box, then logs the message. ShowMessage does not log.
        MessageBox.Show(msg, Product, MessageBoxButtons.OK, MessageBoxIcon.Error)
        AppendLogArr(msg)
    End Sub
    '-------------------------------------------------------------------------
    'ShowMessage - Message Box is displayed
    '-------------------------------------------------------------------------
    Public Sub ShowMessage(ByVal msg As String)
        MessageBox.Show(msg, Product, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    '------------------------------------------------------------------------------------------------------------
    'To Generate Report
    '------------------------------------------------------------------------------------------------------------
    Public Sub Log2File()
        ' Copies the non-empty entries into a new array starting at index 1, because
        ' WriteToLogFile skips index 0. Comparing a String to Nothing in VB also treats "" as
        ' Nothing, so empty strings are dropped too.
        Dim Inx As Short
        Dim LgInx As Short
        Dim LogArray(0) As String

        For Inx = 0 To LogArr.GetUpperBound(0)
            If LogArr(Inx) <> Nothing Then
                LgInx = LgInx + 1
                ReDim Preserve LogArray(LgInx)
                LogArray(LgInx) = LogArr(Inx)
            End If
        Next
        WriteToLogFile(LogArray)
    End Sub

    '------------------------------------------------------------------------------------------------------------
    'WriteToLogFile -Messages WRitten to LogFile
    '------------------------------------------------------------------------------------------------------------
    Public Sub WriteToLogFile(ByVal LogArray As String())
        Dim Inx As Short

        ' The report path is LogFilename, set in main from the output path.
        LogFile.FileName = LogFilename
        LogFile.OpenFileforWriting()

        For Inx = 1 To LogArray.GetUpperBound(0)
            LogFile.Write(LogArray(Inx))
        Next
        LogFile.CloseFile()

    End Sub


    '=============================================================
    ' Main - This procedure is the starting point for Module PCF-current Task.
    '=============================================================
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub main()
        Dim PcffilePath As String
        Dim Command() As String

        ' An empty culture name selects the invariant culture, so all number parsing uses '.' as
        ' the decimal separator, whatever the machine's settings.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("")

        Command = GetCommandLineArgs()

        ' With no ';' on the command line the split yields a single part, so the output path is
        ' missing. For example, "list.txt;out.N;1.2" gives the list file, the output file and the
        ' specific gravity.
        If Command.GetUpperBound(0) = 0 Then ' Atleast two Arguments are required 
            ShowError("Cannot Initialize Application")
            Exit Sub
        End If

        If Command(0) = "" Or Command(1) = "" Then
            ShowError("Cannot Initialize Application")
            Exit Sub
        End If

        PcffilePath = Command(0)

        ' The first argument names a text file listing the PCF paths, not a PCF itself.
        If Not ReadPCFfileNames(PcffilePath) Then Exit Sub

        If Command.GetUpperBound(0) > 1 Then SpGravity = Command(2)

        Try
            ' Initialize must run before ReadConfigini and the PCF reads, because reading fills
            ' the global arrays it clears.
            Initialize()
            ReadConfigini()
            NfilePath = Command(1)
            ' Example: "C:\Out\Line1.N" gives "C:\Out\Line1.rpt".
            LogFilename = IO.Path.ChangeExtension(Command(1), ".rpt")
            '-----------------------------------------------------------------------------------------------------------------------
            'Singe Pcf 
            '******************************************************************************************************************
            If PCFFileNames.Length = 1 Then
                ' PCFFileNames always has at least one slot, so an empty list file also takes this
                ' path and fails in SinglePCFRead.
                TransferSinglePCF()
                Exit Sub
            End If

            '******************************************************************************************************************
            'Mutiple Pcfs
            TransferMultiplePcf()

        Catch ex As Exception
            ' Shows the full exception text, logs a failure message, closes both files and writes
            ' the report.
            ShowMessage(ex.ToString)
            ShowError(vbCrLf & "Unable to create Neutral File. Conversion Failed.")
            Pcf.CloseFile()
            Nfile.CloseFile()
            Log2File()
        End Try

    End Sub
    ''' <summary>
    ''' Reads one PCF path per line, growing the array to fit. Any failure is reported and logged,
    ''' and returns False so main stops.
    ''' </summary>
    Private Function ReadPCFfileNames(ByVal FilePath As String) As Boolean
        Dim FileName As String
        Dim Inx As Short
        Try
            PCFRead.FileName = FilePath

            PCFRead.OpenFileforReading()

            While Not EOF(PCFRead.Findex)
                FileName = PCFRead.Read()
                ReDim Preserve PCFFileNames(Inx)

                PCFFileNames(Inx) = FileName
                Inx = Inx + 1

            End While
            PCFRead.CloseFile()
        Catch ex As Exception
            ShowError("Unable to read pcf File(s). Conversion Failed")
            Return False
        End Try

        Return True
    End Function
    '======================================================================================================================================
    Private Sub TransferSinglePCF()

        ' Each stage stops the conversion on failure. The report is written whichever stage stops
        ' it.
        If Not SinglePCFRead() Then Log2File() : Exit Sub
        If Not PcfFile.Process() Then Log2File() : Exit Sub
        If Not NFileWrite() Then Log2File() : Exit Sub
        Log2File()

    End Sub

    ''' <summary>
    ''' All listed files are read into the same global arrays without a reset in between, so they
    ''' combine into one neutral file. Process and Write then run once, on the PcfFile instance left
    ''' by the last read.
    ''' </summary>
    Private Sub TransferMultiplePcf()

        If Not MuliplePCFRead() Then Log2File() : Exit Sub
        If Not PcfFile.Process() Then Log2File() : Exit Sub

        If Not NFileWrite() Then Log2File() : Exit Sub

        Log2File()
    End Sub

    ''' <summary>
    ''' The PCF must exist and open; then PcfFile.Read fills the global element array while Pcf is
    ''' open, and the file is closed on both success and failure.
    ''' </summary>
    Private Function SinglePCFRead() As Boolean

        Pcf.FileName = PCFFileNames(0)
        If Not System.IO.File.Exists(Pcf.FileName) Then
            ShowError("PCF file '" & Pcf.FileName & "' does not exists. Conversion Failed.")
            Return False
        End If

        If Not Pcf.OpenFileforReading() Then Return False


        PcfFile = New PcfFile
        If Not PcfFile.Read() Then
            Pcf.CloseFile()
            Return False
        End If

        Pcf.CloseFile()

        If numelements = 0 Then
            ShowError("No Piping components available. Check PCF file and Proceed.")
            Return False
        End If

        Return True

    End Function

    Private Function MuliplePCFRead() As Boolean

        For Each FileName As String In PCFFileNames

            ' The lowercased path is what Pcf.FileName, error messages and log headers show.
            FileName = FileName.ToLower
            Pcf.FileName = FileName
            If Not System.IO.File.Exists(Pcf.FileName) Then
                ShowError("PCF file '" & Pcf.FileName & "' does not exists. Conversion Failed.")
                Return False
            End If

            If Not Pcf.OpenFileforReading() Then Return False

            PcfFile = New PcfFile
            If Not PcfFile.Read() Then
                Pcf.CloseFile()
                Return False
            End If

            Pcf.CloseFile()

        Next
        ' The element count is checked only after all files are read, so a file with no components
        ' passes as long as another file supplied some.
        If numelements = 0 Then
            ShowError("No Piping components available. Check PCF(s) file and Proceed.")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Records are written in the order header (with loads), elements, LNodes, then nodes. The
    ''' output file's title is used for both name fields in the header.
    ''' </summary>
    Private Function NFileWrite() As Boolean


        Nfile.FileName = NfilePath

        If Not Nfile.OpenFileforWriting() Then Return False
        WriteHeaderInfo(ToFileName(NfilePath), ToFileName(NfilePath))
        PcfFile.Write()
        WriteLNodes()
        WriteNodes()
        Nfile.CloseFile()
        Return True

    End Function
#Region "Application Execution Routines"

    ''' <summary>
    ''' VB's Command() returns the argument text without the program name. Splitting on ';' keeps
    ''' empty parts and does not trim spaces around each path.
    ''' </summary>
    Public Function GetCommandLineArgs() As String()

        ' split the command line on the delimiter
        ' character to retrieve the command-line arguments
        Dim sep As String = ";"
        Dim Commandline As String = Command()
        Dim Parts() As String = Commandline.Split(sep.ToCharArray)

        Return Parts
    End Function

#End Region
End Module
