''' <summary>
''' Reads a PCF piping file line by line into shared arrays of elements, connection nodes, material
''' records and load cases. It then splits pipes at olet and support points and writes every
''' element. ReadLine classifies each line: a keyword in column one opens a block, sets ReadingPcf
''' and allocates the matching object through AllocateElement or AllocateLnod, while indented lines
''' leave the state alone. Read loops over ReadLine until end of file and passes each line of the
''' active block to the newest element, node or material record. Process and Write work on the
''' arrays Read fills, so Read must run first.
''' </summary>
Public Class PcfFile
    ''' <summary>
    ''' Block type the reader is currently inside, taken from the constants below. It starts at 0
    ''' (NOELEMENT), so Read drops any lines that come before the first recognised keyword.
    ''' </summary>
    Private ReadingPcf As Int16 = 0
    ''' <summary>
    ''' Current file line. ReadLine writes it and Read consumes it, and Read's error message prints
    ''' it so the text of the failing line is shown.
    ''' </summary>
    Private buf As String

#Region "IDs Of Type of Element"
    '=== special cases
    Const FINISH As Int16 = -1
    ''' <summary>
    ''' WELD and NUT below also equal 0, the NOELEMENT value, and ReadLine sets NOELEMENT for those
    ''' keywords. Read drops every line while ReadingPcf is 0, so those blocks produce nothing, and
    ''' AllocateElement allocates nothing for 0.
    ''' </summary>
    Const NOELEMENT As Int16 = 0
    ''' <summary>
    ''' HEADER and MATERIALS sit at 100 and 101, outside the element range 1 to 44, so they cannot
    ''' clash with an element type.
    ''' </summary>
    Const HEADER As Int16 = 100
    Const MATERIALS As Int16 = 101


    ' =============================================================================//
    '
    ' implementation of the factory and function of allocating elements
    '
    ' =============================================================================//

    'define all entities here

    '== pipes
    '== pipes
    Const NUT As Int16 = 0
    ''' <summary>
    ''' From here on each value is both a ReadingPcf state and the Etype stored on the allocated
    ''' Element. ReadLine, AllocateElement and Read all select on these same numbers.
    ''' </summary>
    Const PIPE As Int16 = 1

    '== gaskets
    Const GASKET As Int16 = 2

    '== flanges and associated items and welds
    Const FLANGE As Int16 = 3


    Const ELBOW As Int16 = 4
    Const VALVE As Int16 = 5
    Const TEE As Int16 = 6
    Const REDUCER_CONCENTRIC As Int16 = 7
    Const ELBOW_TEED As Int16 = 8
    Const CAP As Int16 = 9
    Const CONNECTOR As Int16 = 10
    Const COUPLING As Int16 = 11
    Const CROSS As Int16 = 12
    Const FILTER As Int16 = 13
    Const FILTER_ANGLE As Int16 = 14
    Const FILTER_OFFSET As Int16 = 15
    Const INSTRUMENT As Int16 = 16
    Const INSTRUMENT_3WAY As Int16 = 17
    Const INSTRUMENT_4WAY As Int16 = 18
    Const INSTRUMENT_ANGLE As Int16 = 19
    Const INSTRUMENT_OFFSET As Int16 = 20
    Const INSTRUMENT_TEE As Int16 = 21
    Const LAPJOINT_RING As Int16 = 22
    Const LAPJOINT_STUBEND As Int16 = 23
    Const MISC_COMPONENT As Int16 = 24
    Const MISC_COMPONENT_ANGLE As Int16 = 25
    Const MISC_COMPONENT_OFFSET As Int16 = 26
    Const MISC_HYGENIC As Int16 = 27
    Const REDUCER_CONCENTRIC_TEED As Int16 = 28
    Const REDUCER_ECCENTRIC As Int16 = 29
    Const SAFETY_DISC As Int16 = 30
    Const SUPPORT As Int16 = 31
    Const TRAP As Int16 = 32
    Const TRAP_ANGLE As Int16 = 33
    Const TRAP_OFFSET As Int16 = 34
    Const UNION As Int16 = 35
    Const VALVE_3WAY As Int16 = 36
    Const VALVE_4WAY As Int16 = 37
    Const VALVE_ANGLE As Int16 = 38
    Const Y_PIECE_FITTING As Int16 = 39

    '=== Olet
    Const OLET As Int16 = 40

    '=== Weld And Nut
    Const WELD As Int16 = 0

    ''' <summary>
    ''' PIPELINE_REF and CONN_REF are reader states only and no Element is created for them;
    ''' CONN_REF allocates a connection node instead.
    ''' </summary>
    Const PIPELINE_REF As Int16 = 41

    Const CONN_REF As Int16 = 42
    ''' <summary>
    ''' Reader state for end-position blocks. AllocateElement builds a Support for it but stores
    ''' Etype SUPPORT, so only Read's state tells the two apart.
    ''' </summary>
    Const NOSUPPORT As Int16 = 43
    Const CLAMP As Int16 = 44

#End Region

#Region "Validate PCF File"

    ''' <summary>
    ''' Read drops a line when this returns NOELEMENT. Because the value comes back unchanged,
    ''' skipping depends on ReadingPcf alone.
    ''' </summary>
    Public Overloads Function validate(ByVal Etype As Int16) As Int16
        '   for a while, we keep it dummy
        Return Etype
    End Function


#End Region


    ''' <summary>
    ''' Grows LNodes by one, keeping earlier entries, and puts a fresh node in the new last slot.
    ''' Read's CONN_REF case then feeds each following block line to LNodes(numlnod), so this must
    ''' run before those lines arrive.
    ''' </summary>
    Public Sub AllocateLnod()
        numlnod = numlnod + 1
        ReDim Preserve LNodes(numlnod)
        LNodes(numlnod) = New LNodes
    End Sub

    ''' <summary>
    ''' Appends one Element and attaches the type object chosen by Etype, with einx set to the new
    ''' array index so the object knows its own slot. Read sends block lines to
    ''' element(numelements), so the newest element is always the one being filled. Etype 0 neither
    ''' allocates nor matches any Case, so the call does nothing.
    ''' </summary>
    Public Sub AllocateElement(ByVal Etype As Int16)
        If Etype <> 0 Then '---- skip the end of file flag 
            ' The count is raised before ReDim, so element(numelements) is the new slot; ReDim
            ' Preserve keeps the earlier elements in place.
            numelements = numelements + 1
            ReDim Preserve element(numelements)
            element(numelements) = New Element
            '---- first add the load case if it does not exists    
            If numelements = 1 Then 'Just to optimize code looking up LoadSegId 
                ' On the first element only: if no PIPELINE-TEMP or PIPELINE-PRES line has set
                ' LoadSegId yet, a load case with value 0.0 is created, so there is a current load
                ' case from the first element on.
                If LoadSegId = 0 Then 'Then are not only Loads but also the Pressures
                    LoadSegId = AllocateLoad(0.0) 'Add Load Case at first elemnt Line
                End If
            End If
        End If

        ' Each branch does the same three steps for its type: create the object, record the type
        ' number on the Element, and store the index.
        Select Case Etype
            Case PIPE
                element(numelements).pEtype = New Pipe
                element(numelements).Etype = PIPE
                element(numelements).pEtype.einx = numelements
            Case GASKET
                element(numelements).pEtype = New Gasket
                element(numelements).Etype = GASKET
                element(numelements).pEtype.einx = numelements
            Case FLANGE
                element(numelements).pEtype = New Flange
                element(numelements).Etype = FLANGE
                element(numelements).pEtype.einx = numelements
            Case ELBOW
                element(numelements).pEtype = New Elbow
                element(numelements).Etype = ELBOW
                element(numelements).pEtype.einx = numelements
            Case VALVE
                element(numelements).pEtype = New Valve
                element(numelements).Etype = VALVE
                element(numelements).pEtype.einx = numelements
            Case TEE
                element(numelements).pEtype = New Tee
                element(numelements).Etype = TEE
                element(numelements).pEtype.einx = numelements
            Case REDUCER_CONCENTRIC
                element(numelements).pEtype = New Reducer_Concentric
                element(numelements).Etype = REDUCER_CONCENTRIC
                element(numelements).pEtype.einx = numelements
            Case ELBOW_TEED
                element(numelements).pEtype = New Elbo_teed
                element(numelements).Etype = ELBOW_TEED
                element(numelements).pEtype.einx = numelements
            Case CAP
                element(numelements).pEtype = New Cap
                element(numelements).Etype = CAP
                element(numelements).pEtype.einx = numelements
            Case CLAMP
                element(numelements).pEtype = New Clamp
                element(numelements).Etype = CLAMP
                element(numelements).pEtype.einx = numelements
            Case CONNECTOR
                element(numelements).pEtype = New Connector
                element(numelements).Etype = CONNECTOR
                element(numelements).pEtype.einx = numelements
            Case COUPLING
                element(numelements).pEtype = New Coupling
                element(numelements).Etype = COUPLING
                element(numelements).pEtype.einx = numelements
            Case CROSS
                element(numelements).pEtype = New Cross
                element(numelements).Etype = CROSS
                element(numelements).pEtype.einx = numelements
            Case FILTER
                element(numelements).pEtype = New Filter
                element(numelements).Etype = FILTER
                element(numelements).pEtype.einx = numelements
            Case FILTER_ANGLE
                element(numelements).pEtype = New Filter_Angle
                element(numelements).Etype = FILTER_ANGLE
                element(numelements).pEtype.einx = numelements
            Case FILTER_OFFSET
                element(numelements).pEtype = New Filter_Offset
                element(numelements).Etype = FILTER_OFFSET
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT
                element(numelements).pEtype = New Instrument
                element(numelements).Etype = INSTRUMENT
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT_3WAY
                element(numelements).pEtype = New Instrument_3Way
                element(numelements).Etype = INSTRUMENT_3WAY
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT_4WAY
                element(numelements).pEtype = New Instrument_4Way
                element(numelements).Etype = INSTRUMENT_4WAY
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT_ANGLE
                element(numelements).pEtype = New Instrument_Angle
                element(numelements).Etype = INSTRUMENT_ANGLE
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT_OFFSET
                element(numelements).pEtype = New Instrument_Offset
                element(numelements).Etype = INSTRUMENT_OFFSET
                element(numelements).pEtype.einx = numelements
            Case INSTRUMENT_TEE
                element(numelements).pEtype = New Instrument_tee
                element(numelements).Etype = INSTRUMENT_TEE
                element(numelements).pEtype.einx = numelements
            Case LAPJOINT_STUBEND
                element(numelements).pEtype = New Lapjoint_stubend
                element(numelements).Etype = LAPJOINT_STUBEND
                element(numelements).pEtype.einx = numelements
            Case LAPJOINT_RING
                element(numelements).pEtype = New Lapjoint_ring
                element(numelements).Etype = LAPJOINT_RING
                element(numelements).pEtype.einx = numelements
            Case MISC_COMPONENT
                element(numelements).pEtype = New Misc_Component
                element(numelements).Etype = MISC_COMPONENT
                element(numelements).pEtype.einx = numelements
            Case MISC_COMPONENT_ANGLE
                element(numelements).pEtype = New Misc_Component_Angle
                element(numelements).Etype = MISC_COMPONENT_ANGLE
                element(numelements).pEtype.einx = numelements
            Case MISC_COMPONENT_OFFSET
                element(numelements).pEtype = New Misc_Component_Offset
                element(numelements).Etype = MISC_COMPONENT_OFFSET
                element(numelements).pEtype.einx = numelements
            Case MISC_HYGENIC
                element(numelements).pEtype = New Misc_Hygenic
                element(numelements).Etype = MISC_HYGENIC
                element(numelements).pEtype.einx = numelements
            Case REDUCER_CONCENTRIC_TEED
                element(numelements).pEtype = New Reducer_Concentric_teed
                element(numelements).Etype = REDUCER_CONCENTRIC_TEED
                element(numelements).pEtype.einx = numelements
            Case REDUCER_ECCENTRIC
                element(numelements).pEtype = New Reducer_Eccentric
                element(numelements).Etype = REDUCER_ECCENTRIC
                element(numelements).pEtype.einx = numelements
            Case SAFETY_DISC
                element(numelements).pEtype = New Safety_Disc
                element(numelements).Etype = SAFETY_DISC
                element(numelements).pEtype.einx = numelements
            Case SUPPORT
                element(numelements).pEtype = New Support
                element(numelements).Etype = SUPPORT
                element(numelements).pEtype.einx = numelements
            ' End-position blocks reuse the Support class and are recorded as SUPPORT; Read later
            ' marks them with SupportType "NoSupp".
            Case NOSUPPORT
                element(numelements).pEtype = New Support
                element(numelements).Etype = SUPPORT
                element(numelements).pEtype.einx = numelements
            Case TRAP
                element(numelements).pEtype = New Trap
                element(numelements).Etype = TRAP
                element(numelements).pEtype.einx = numelements
            Case TRAP_ANGLE
                element(numelements).pEtype = New Trap_Angle
                element(numelements).Etype = TRAP_ANGLE
                element(numelements).pEtype.einx = numelements
            Case TRAP_OFFSET
                element(numelements).pEtype = New Trap_Offset
                element(numelements).Etype = TRAP_OFFSET
                element(numelements).pEtype.einx = numelements
            Case UNION
                element(numelements).pEtype = New Union
                element(numelements).Etype = UNION
                element(numelements).pEtype.einx = numelements
            Case VALVE_3WAY
                element(numelements).pEtype = New Valve_3Way
                element(numelements).Etype = VALVE_3WAY
                element(numelements).pEtype.einx = numelements
            Case VALVE_4WAY
                element(numelements).pEtype = New Valve_4Way
                element(numelements).Etype = VALVE_4WAY
                element(numelements).pEtype.einx = numelements
            Case VALVE_ANGLE
                element(numelements).pEtype = New Valve_Angle
                element(numelements).Etype = VALVE_ANGLE
                element(numelements).pEtype.einx = numelements
            Case Y_PIECE_FITTING
                element(numelements).pEtype = New Y_Piece_fitting
                element(numelements).Etype = Y_PIECE_FITTING
                element(numelements).pEtype.einx = numelements
            Case OLET
                element(numelements).pEtype = New Olet
                element(numelements).Etype = OLET
                element(numelements).pEtype.einx = numelements
        End Select
    End Sub

    ''' <summary>
    ''' Reads the next non-empty line into buf ("" when only empty lines were left) and, when it
    ''' starts a new block, switches ReadingPcf.
    ''' LineNumber also counts the empty lines skipped, so messages give the real file line.
    ''' </summary>
    Public Sub ReadLine()
        Do
            buf = Pcf.Read()
            LineNumber = LineNumber + 1
        Loop While Len(buf) = 0 And Not EOF(Pcf.Findex)
        '- need to exclude comment lines
        If Len(buf) < 2 OrElse buf.Substring(1, 1) = " " Then
            ' Lines shorter than two characters, and lines whose second character is a blank
            ' (indented attribute lines), return here with ReadingPcf unchanged. Read then gives
            ' them to whichever block was opened last. For example, "    END-POINT 0 0 0" goes to
            ' the current element, while "PIPE" is classified below.
            Return
        End If

        '
        ' see, whether new pipeline has been started
        '
        buf = ToSingleBlank(buf) 'Remove multiple blanks
        ' After blanks are collapsed, lines(0) is the keyword and lines(1), if present, is its
        ' first value.
        Dim lines() As String
        Try
            lines = Split(buf, " ")
        Catch r As System.NullReferenceException
            ' On failure a two-slot array is built with the whole line as keyword, so the Select
            ' below still has a lines(0) to test.
            lines = New String(1) {}
            lines(0) = buf
        End Try
        ' Keywords are matched upper-cased. Element keywords set ReadingPcf and allocate at once.
        ' Value keywords (units, temperature, pressure) are applied here and leave ReadingPcf as
        ' it was.
        Select Case UCase(lines(0))
            Case "PIPELINE-REFERENCE"
                ReadingPcf = PIPELINE_REF
                ' The reference value is stored only when one follows the keyword.
                If UBound(lines) > 0 Then PipeLineRef = lines(1)
                Exit Sub
            Case "ISOGEN-FILES" ' new pipeline has been started
                ' Read has no HEADER case, so the lines of a header block are consumed without
                ' effect.
                ReadingPcf = HEADER
                Exit Sub
            Case "UNITS-BORE"
                ' This keyword needs a value: with the keyword alone, lines(1) raises an error
                ' that Read's Catch reports with the line number.
                BoreUnits = UCase(lines(1))
                ' Both inch spellings end up as "IN", and INCH-SIXTEENTHS also sets
                ' IsInchSixtenths. Any other unit, such as MM, is kept upper-cased as given.
                If BoreUnits = "INCH-SIXTEENTHS" Then
                    IsInchSixtenths = True
                    BoreUnits = "IN"
                End If
                If BoreUnits = "INCH" Then
                    BoreUnits = "IN"
                End If
                Exit Sub
            Case "UNITS-CO-ORDS"
                CoordUnits = UCase(lines(1))
                ' Only INCH switches BaseUnits to ENGLISH and sets the four record names; any
                ' other value leaves those globals as they were.
                If CoordUnits = "INCH" Then 'INCH-10-2
                    BaseUnits = "ENGLISH"
                    MLOAD = "LOAD"
                    MPROP = "PROP"
                    MLNOD = "LNOD"
                    MNODE = "NODE"
                End If
                Exit Sub

            Case "UNITS-WEIGHT"
                WtUnits = UCase(lines(1))
                ' KGS becomes KG and LBS becomes LB; any other value is kept upper-cased.
                If WtUnits = "KGS" Then
                    WtUnits = "KG"
                End If
                If WtUnits = "LBS" Then
                    WtUnits = "LB"
                End If
                Exit Sub

            Case "PIPELINE-TEMP"
                If UBound(lines) > 0 Then
                    ' A top-level PIPELINE-TEMP opens a new load case and makes it current, so
                    ' pressures read afterwards attach to it. For example, "PIPELINE-TEMP 150"
                    ' calls AllocateLoad(150.0). A non-numeric value makes CDbl throw, and Read
                    ' reports it.
                    LoadSegId = AllocateLoad(CDbl(lines(1))) 'required for inserting the Pressures to proper Load case
                End If
                Exit Sub
            Case "PIPELINE-PRES"
                If UBound(lines) > 0 Then
                    ' The value returned by AddPressure replaces LoadSegId as the current load
                    ' case.
                    LoadSegId = AddPressure(CDbl(lines(1))) 'required for inserting the Pressures to proper Load case
                End If
                Exit Sub
            Case "WELD", "NUT"
                ' The lines of WELD and NUT blocks are dropped by Read until the next keyword
                ' changes the state.
                ReadingPcf = NOELEMENT
                Exit Sub
            Case "MATERIALS", "ITEM-CODE" '- materials lbrary
                ' Both keywords send the following lines, and this keyword line itself, to the
                ' current material record in Read.
                ReadingPcf = MATERIALS
                Exit Sub
            '-----------------pipes
            Case "PIPE", "PIPE-BLOCK-FIXED", "PIPE-BLOCK-VARIABLE", "PIPE-FIXED"
                ' All four pipe keywords produce the same PIPE element.
                ReadingPcf = PIPE
                AllocateElement(PIPE)
                Exit Sub
            '-----------------Gasket
            Case "GASKET"
                ReadingPcf = GASKET
                AllocateElement(GASKET)
                Exit Sub
            '-----------------Flanges
            Case "FLANGE", "FLANGE-BLIND", "FLANGE-REDUCING-CONCENTRIC", "FLANGE-REDUCING-ECCENTRIC"
                ReadingPcf = FLANGE
                AllocateElement(FLANGE)
                Exit Sub
            Case "ELBOW", "BEND"
                ReadingPcf = ELBOW
                AllocateElement(ELBOW)
                Exit Sub
            Case "VALVE"
                ReadingPcf = VALVE
                AllocateElement(VALVE)
                Exit Sub
            Case "TEE"
                ReadingPcf = TEE
                AllocateElement(TEE)
                Exit Sub
            Case "REDUCER-CONCENTRIC", "REDUCER"
                ReadingPcf = REDUCER_CONCENTRIC
                AllocateElement(REDUCER_CONCENTRIC)
                Exit Sub
            Case "ELBOW-TEED", "BEND-TEED"
                ReadingPcf = ELBOW_TEED
                AllocateElement(ELBOW_TEED)
                Exit Sub
            Case "CAP"
                ReadingPcf = CAP
                AllocateElement(CAP)
                Exit Sub
            Case "CLAMP"
                ReadingPcf = CLAMP
                AllocateElement(CLAMP)
                Exit Sub

            Case "CONNECTOR"
                ReadingPcf = CONNECTOR
                AllocateElement(CONNECTOR)

                Exit Sub
            Case "COUPLING"
                ReadingPcf = COUPLING
                AllocateElement(COUPLING)
                Exit Sub
            Case "CROSS"
                ReadingPcf = CROSS
                AllocateElement(CROSS)
                Exit Sub
            Case "FILTER"
                ReadingPcf = FILTER
                AllocateElement(FILTER)
                Exit Sub
            Case "FILTER-ANGLE"
                ReadingPcf = FILTER_ANGLE
                AllocateElement(FILTER_ANGLE)
                Exit Sub
            Case "FILTER-OFFSET"
                ReadingPcf = FILTER_OFFSET
                AllocateElement(FILTER_OFFSET)
                Exit Sub
            Case "INSTRUMENT"
                ReadingPcf = INSTRUMENT
                AllocateElement(INSTRUMENT)
                Exit Sub
            Case "INSTRUMENT-3WAY"
                ReadingPcf = INSTRUMENT_3WAY
                AllocateElement(INSTRUMENT_3WAY)
                Exit Sub
            Case "INSTRUMENT-4WAY"
                ReadingPcf = INSTRUMENT_4WAY
                AllocateElement(INSTRUMENT_4WAY)
                Exit Sub
            Case "INSTRUMENT-ANGLE"
                ReadingPcf = INSTRUMENT_ANGLE
                AllocateElement(INSTRUMENT_ANGLE)
                Exit Sub
            Case "INSTRUMENT-OFFSET"
                ReadingPcf = INSTRUMENT_OFFSET
                AllocateElement(INSTRUMENT_OFFSET)
                Exit Sub
            Case "INSTRUMENT-TEE"
                ReadingPcf = INSTRUMENT_TEE
                AllocateElement(INSTRUMENT_TEE)
                Exit Sub
            Case "LAPJOINT-RING"
                ReadingPcf = LAPJOINT_RING
                AllocateElement(LAPJOINT_RING)
                Exit Sub
            Case "LAPJOINT-STUBEND"
                ' The global LAPJOINT_STUB_END decides whether a stub end is built as a plain pipe
                ' or as its own element type.
                If LAPJOINT_STUB_END = "PIPE" Then
                    ReadingPcf = PIPE
                    AllocateElement(PIPE)
                Else
                    ReadingPcf = LAPJOINT_STUBEND
                    AllocateElement(LAPJOINT_STUBEND)
                End If
                Exit Sub

            Case "MISC-COMPONENT"
                ReadingPcf = MISC_COMPONENT
                AllocateElement(MISC_COMPONENT)
                Exit Sub
            Case "MISC-COMPONENT-ANGLE"
                ReadingPcf = MISC_COMPONENT_ANGLE
                AllocateElement(MISC_COMPONENT_ANGLE)
                Exit Sub
            Case "MISC-COMPONENT-OFFSET"
                ReadingPcf = MISC_COMPONENT_OFFSET
                AllocateElement(MISC_COMPONENT_OFFSET)
                Exit Sub
            Case "MISC-HYGENIC"
                ReadingPcf = MISC_HYGENIC
                AllocateElement(MISC_HYGENIC)
                Exit Sub
            Case "REDUCER-CONCENTRIC-TEED"
                ReadingPcf = REDUCER_CONCENTRIC_TEED
                AllocateElement(REDUCER_CONCENTRIC_TEED)
                Exit Sub
            Case "REDUCER-ECCENTRIC"
                ReadingPcf = REDUCER_ECCENTRIC
                AllocateElement(REDUCER_ECCENTRIC)
                Exit Sub
            Case "SAFETY-DISC"
                ReadingPcf = SAFETY_DISC
                AllocateElement(SAFETY_DISC)
                Exit Sub
            Case "SUPPORT"
                ReadingPcf = SUPPORT
                AllocateElement(SUPPORT)
                Exit Sub
            Case "END-POSITION-DRAIN", "END-POSITION-NULL", "END-POSITION-OPEN", "END-POSITION-VENT"
                ' The four end-position keywords become a support element that Read flags as
                ' "NoSupp".
                ReadingPcf = NOSUPPORT
                AllocateElement(NOSUPPORT)
                Exit Sub
            Case "TRAP"
                ReadingPcf = TRAP
                AllocateElement(TRAP)
                Exit Sub
            Case "TRAP-ANGLE"
                ReadingPcf = TRAP_ANGLE
                AllocateElement(TRAP_ANGLE)
                Exit Sub
            Case "TRAP-OFFSET"
                ReadingPcf = TRAP_OFFSET
                AllocateElement(TRAP_OFFSET)
                Exit Sub
            Case "UNION"
                ReadingPcf = UNION
                AllocateElement(UNION)
                Exit Sub
            Case "VALVE-3WAY"
                ReadingPcf = VALVE_3WAY
                AllocateElement(VALVE_3WAY)
                Exit Sub
            Case "VALVE-4WAY"
                ReadingPcf = VALVE_4WAY
                AllocateElement(VALVE_4WAY)
                Exit Sub
            Case "VALVE-ANGLE"
                ReadingPcf = VALVE_ANGLE
                AllocateElement(VALVE_ANGLE)
                Exit Sub
            Case "Y-PIECE-FITTING"
                ReadingPcf = Y_PIECE_FITTING
                AllocateElement(Y_PIECE_FITTING)
                Exit Sub

            Case "OLET", "TEE-STUB"
                ReadingPcf = OLET
                AllocateElement(OLET)
                Exit Sub
            Case "NOZZLE", "END-CONNECTION-EQUIPMENT"
                ' Nozzles and equipment ends allocate a connection node, not an element; Read
                ' sends their lines to LNodes.
                ReadingPcf = CONN_REF
                AllocateLnod()
                Exit Sub
            Case "FINISH"

                ReadingPcf = FINISH
                ' AllocateElement ignores 0, so FINISH allocates nothing. Read has no FINISH case,
                ' so any later lines are read but unused until another keyword appears.
                AllocateElement(NOELEMENT)
                Exit Sub
            Case Else
                ' Resetting to NOELEMENT makes Read drop the unknown block's indented lines
                ' instead of giving them to the previous element. The keyword and line number are
                ' logged.
                ReadingPcf = NOELEMENT
                Dim strMessage As String
                strMessage = "Unknown Item " & UCase(lines(0)) & " in line number " & CStr(LineNumber) & _
                    ". Hence, this component is excluded from Transfer."
                AppendLogArr(strMessage)
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Reads Pcf to end of file. ReadLine fetches and classifies each line, then the Select hands
    ''' the line to the reader of the active block. Returns True when the end is reached, or False
    ''' after showing an error if any reader or conversion throws.
    ''' </summary>
    Public Function Read() As Boolean
        Try

            ' LineNumber restarts here, and ReadLine raises it once per physical line, including
            ' skipped empty ones.
            LineNumber = 0

            ' Each turn consumes at least one line through ReadLine, so the loop moves toward EOF.
            While Not EOF(Pcf.Findex)

                ReadLine()

                ' Lines are dropped while ReadingPcf is NOELEMENT: before the first keyword, in
                ' WELD or NUT blocks, and after an unknown keyword.
                If validate(ReadingPcf) = NOELEMENT Then Continue While

                '
                '   to have correct information about element
                '
                Select Case ReadingPcf

                    '== Parsing Materials Library
                    Case MATERIALS
                        '- need to make materials library
                        If numMtrl_Info = -1 Then
                            ' numMtrl_Info = -1 means no material record exists yet, so a default
                            ' one is made first. Every materials line then goes to the last
                            ' record, Mtrl_Info(numMtrl_Info).
                            AllocateMaterialInfo("") 'no materials file is given, thus make the default materials
                        End If
                        Dim strBuff As String
                        strBuff = ToSingleBlank(buf)
                        ' Only the first blank becomes ";". This separates the keyword from the
                        ' rest of the line while keeping blanks inside the value; for example,
                        ' "KEY A B" becomes "KEY;A B".
                        strBuff = Replace(strBuff, " ", ";", 1, 1)
                        Mtrl_Info(numMtrl_Info).Read(strBuff)

                    Case PIPELINE_REF
                        ' IndexOf > 0 matches the keyword only when it is not the very first
                        ' character, which fits indented lines inside a pipeline-reference block.
                        ' Lines that start with it are handled in ReadLine instead. ToLower makes
                        ' the test case-insensitive.
                        If buf.ToLower().IndexOf("pipeline-temp") > 0 Then
                            buf = ToSingleBlank(buf)
                            Dim lines() As String = buf.Split(CChar(" "))
                            If UBound(lines) > 0 Then
                                ' With no value after the keyword, the load case is created with
                                ' 0.0 instead.
                                LoadSegId = AllocateLoad(CDbl(lines(1))) 'required for inserting the Pressures to proper Load case
                            Else
                                LoadSegId = AllocateLoad(0.0)
                            End If
                        End If

                        ' The pressure lookup runs independently, so a line holding both words
                        ' would feed both calls.
                        If buf.ToLower().IndexOf("pipeline-pres") > 0 Then
                            buf = ToSingleBlank(buf)
                            Dim lines() As String = buf.Split(CChar(" "))
                            If UBound(lines) > 0 Then
                                LoadSegId = AddPressure(CDbl(lines(1))) 'required for inserting the Pressures to proper Load case
                            Else
                                LoadSegId = AddPressure(0.0)
                            End If
                        End If

                    Case CONN_REF
                        ' Node lines go to the node most recently created by AllocateLnod.
                        LNodes(numlnod).Read(ToSingleBlank(buf))

                        '== Parsing Elements
                    Case PIPE
                        ' The block's keyword line arrives here too, because ReadLine allocates
                        ' and then returns to this loop. Each element reader therefore receives
                        ' its header line first, then its indented lines, always with blanks
                        ' collapsed.
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case GASKET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case FLANGE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case ELBOW
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case VALVE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case TEE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case REDUCER_CONCENTRIC
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case ELBOW_TEED
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case CAP
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case CLAMP
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case CONNECTOR
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case COUPLING
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case CROSS
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case FILTER
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case FILTER_ANGLE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case FILTER_OFFSET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT_3WAY
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT_4WAY
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT_ANGLE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT_OFFSET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case INSTRUMENT_TEE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case LAPJOINT_STUBEND
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case LAPJOINT_RING
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case MISC_COMPONENT
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case MISC_COMPONENT_ANGLE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case MISC_COMPONENT_OFFSET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case MISC_HYGENIC
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case REDUCER_CONCENTRIC_TEED
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case REDUCER_ECCENTRIC
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case SAFETY_DISC
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case SUPPORT
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case NOSUPPORT 'treated as SUPPORT but zero length 
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                        ' Set after every line the reader takes, so it is always "NoSupp" at the
                        ' end. This flag is the only thing separating end-position blocks from
                        ' real supports, which share the same Etype.
                        element(numelements).pEtype.SupportType = "NoSupp"
                    Case TRAP
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case TRAP_ANGLE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case TRAP_OFFSET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case UNION
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case VALVE_3WAY
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case VALVE_4WAY
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case VALVE_ANGLE
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case Y_PIECE_FITTING
                        element(numelements).pEtype.Read(ToSingleBlank(buf))
                    Case OLET
                        element(numelements).pEtype.Read(ToSingleBlank(buf))

                End Select
            End While

            ' Reached only when the loop ends at end of file without an exception.
            Read = True
        Catch er As Exception
            ' The message names the file, the counted line number and the text held in buf; the
            ' function then returns False.
            Dim s As String = "Error in Pcf file" & vbCrLf & Pcf.FileName _
                        & " at  Linenumber =  " & CStr(LineNumber) & "." & vbCrLf & buf & vbCrLf
            ShowError(s & Err.Description + " Unable to Read pcf file. Conversion Failed.")
            Return False
        End Try
    End Function

    '- to break appropriate element(ewnd the new Line must be started)

    Public Function PointFound(ByVal Inx As Int32, ByRef Cpnt As Position) As Boolean

        ' Tests whether Cpnt lies on the segment between element Inx's end points valp1 and valp2.
        ' On a hit Cpnt.Processed is set, which the support pass in Process checks to skip points
        ' already used. The element's end points must already be filled by Read.
        Dim p1 As Position
        Dim p2 As Position

        p1 = element(Inx).pEtype.valp1
        p2 = element(Inx).pEtype.valp2

        ' The point is marked only on a hit; a miss leaves Processed as it was.
        If PointOnLine(p1, p2, Cpnt) Then
            Cpnt.Processed = True
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Splits pipes at special points, then lets each element finish its own data. Olet centre
    ''' points are applied first and support points second, and support points already marked
    ''' Processed are skipped. Only PIPE elements are searched, and for each point at most one pipe
    ''' is broken: the first one in element order that contains it. Returns True, or False after a
    ''' message box if anything throws.
    ''' </summary>
    Public Function Process() As Boolean
        Dim I As Int32 = 1
        Dim j As Int32 = 1

        Try
            Dim pnt As Position
            '1)  The support overrides the olet point.  So the olet is tested against supports,and then against operating supports and centr changes last
            For j = 1 To OletCentrPntsCount
                ' Points are read 1-based, up to OletCentrPntsCount.
                pnt = OletCentrPnts(j)
                ' The For limit numelements is evaluated once when the loop starts, so elements
                ' added inside it are only searched from the next point on.
                For I = 1 To numelements
                    ' Fittings, supports and every other type are never broken.
                    If element(I).Etype = PIPE Then
                        'intresting that realy not check because
                        'the olets do not modify PCF at all, neither
                        'the pipe broken or changed, so olet is not more
                        'than the supports
                        If (PointFound(I, pnt)) Then
                            '   break a pipe only
                            BreakPipe(I, pnt)
                            ' Leaving at the first hit means one point splits only one pipe.
                            Exit For
                        End If
                    End If
                Next
            Next

            '2) The centr point of the olet overrides the centr point of the support (operating and equipment supports)
            For j = 1 To SupportPntsCount 'For the pipe, the support must be broken correctly.
                ' Support points go through the same search, after every olet point has been
                ' applied.
                pnt = SupportPnts(j)
                ' Points already matched, for example by PointFound during the olet pass, are not
                ' used to break a pipe again.
                If pnt.Processed Then Continue For '- this point has been processed
                For I = 1 To numelements
                    If element(I).Etype = PIPE Then
                        'intresting that realy not check because
                        'the olets do not modify PCF at all, neither
                        'the pipe broken or changed, so olet is not more
                        'than the supports
                        If (PointFound(I, pnt)) Then
                            '   break a pipe only
                            BreakPipe(I, pnt)
                            Exit For
                        End If
                    End If
                Next
            Next

            For I = 1 To numelements
                ' Each element, broken or not, runs its own Process only after all breaks are
                ' done.
                element(I).pEtype.Process()
            Next

            ' When the Catch runs, this line is skipped and the function returns its default,
            ' False.
            Process = True
        Catch er As Exception
            MsgBox(er.Message)
        End Try
    End Function

    ''' <summary>
    ''' Calls each element's own Write in array order, from 1 to numelements, so output follows
    ''' allocation order.
    ''' </summary>
    Public Sub Write()

        Dim I As Int32
        For I = 1 To numelements
            element(I).pEtype.Write()
        Next
    End Sub

End Class
