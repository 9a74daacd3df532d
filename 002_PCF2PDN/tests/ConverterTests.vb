''' <summary>
''' Drives the converter end to end through Conversion: each test writes PCF text inline, then
''' checks the OUT.N records and report lines the run left behind. Records are fetched by their
''' first field and split on commas, and node numbers are found by co-ordinates with NodeAt, so
''' assertions compare nodes with each other rather than with fixed numbers. In component records,
''' field 2 is the pipeline reference, and fields 5 and 6 are the start and end nodes. Field 7 is
''' the support type in HA records and a third node in EL records.
''' </summary>
Public Class ConverterTests

    <Fact>
    Public Sub SinglePcfBecomesOneNeutralFileAndAnEmptyReport()
        ' One of each common component in a single run; the olet centre at 500,0,0 and the support
        ' at 1150,1400,0 both lie on pipes, so each splits its pipe.
        Dim c As New Conversion("ISOGEN-FILES ISOGEN.FLS
UNITS-BORE MM
UNITS-CO-ORDS MM
UNITS-WEIGHT KGS
PIPELINE-REFERENCE LINE-1
    PIPELINE-TEMP 150
    PIPELINE-PRES 10
PIPE
    END-POINT 0 0 0 100 BW
    END-POINT 1000 0 0 100 BW
    ITEM-CODE P1
OLET
    CENTRE-POINT 500 0 0
    BRANCH1-POINT 500 100 0 25
    ITEM-CODE P1
ELBOW
    END-POINT 1000 0 0 100 BW
    END-POINT 1150 150 0 100 BW
    CENTRE-POINT 1150 0 0
    ITEM-CODE P1
TEE
    END-POINT 1150 150 0 100 BW
    END-POINT 1150 450 0 100 BW
    CENTRE-POINT 1150 300 0
    BRANCH1-POINT 1300 300 0 50 BW
VALVE
    END-POINT 1150 450 0 100 FL
    END-POINT 1150 750 0 100 FL
    CENTRE-POINT 1150 600 0
    WEIGHT 45
    ITEM-CODE V1
REDUCER-CONCENTRIC
    END-POINT 1150 750 0 100 BW
    END-POINT 1150 900 0 80 BW
    ITEM-CODE X9
PIPE
    END-POINT 1150 900 0 80 BW
    END-POINT 1150 1900 0 80 BW
SUPPORT
    CO-ORDS 1150 1400 0 0
    SKEY 01HG
NOZZLE
    CO-ORDS 1150 1900 0 80
    ATTRIBUTE1 1 0 0
MATERIALS
ITEM-CODE P1
    MATERIAL A106-B
ITEM-CODE V1
    MATERIAL A216-WCB
")
        Assert.Contains("UNITS, MM, KG", c.N)
        ' MLOAD records whose field 3 is "3" describe a load case; fields 8 and 9 are pressure
        ' then temperature, so PRES 10 and TEMP 150 give {"10","150"}.
        Dim load As String() = Assert.Single(c.Records("MLOAD").Where(Function(f) f(3) = "3"))
        Assert.Equal({"10", "150"}, load.Skip(8))

        ' Each pipe is broken once: at the olet's centre and at the support.
        Dim components = c.N.Select(Function(l) l.Split(","c)).Where(Function(f) f.Length > 6 AndAlso f(4) = "CODE0").ToArray()
        ' Records with more than six fields and CODE0 in field 4 are the components; the expected
        ' sequence pins the order they are written in, not just how many there are.
        Assert.Equal({"PI", "PI", "HA", "EL", "TW", "VA", "RC", "PI", "HA", "PI", "PI"}, components.Select(Function(f) f(0)))
        Assert.All(components, Sub(f) Assert.Equal("LINE-1", f(2)))
        ' HA field 7 reads "OLET" for the olet's own record and the SKEY value for the support.
        Assert.Equal({"OLET", "01HG"}, components.Where(Function(f) f(0) = "HA").Select(Function(f) f(7)))
        ' The olet's HA record sits on the node at its centre point, which shows that the pipe was
        ' broken there.
        Assert.Equal(c.NodeAt(500, 0, 0), components(2)(5))
        Assert.Equal(c.NodeAt(1150, 1400, 0), components(8)(5))

        ' Materials are found by ITEM-CODE; an unknown code leaves the field empty.
        Dim materials = c.Records("MPROP").Where(Function(f) f(3) = "1" And f(1) <> "HA").Select(Function(f) f(1) & ":" & f(4))
        ' Material is field 4 of MPROP card "1"; an item code with no MATERIALS entry (X9), or no
        ' item code at all, leaves it empty.
        Assert.Equal({"PI:A106-B", "PI:A106-B", "EL:A106-B", "TW:", "VA:A216-WCB", "RC:", "PI:", "PI:A106-B", "PI:"}, materials)

        ' The nozzle becomes a single LNOD record placed at the node of its CO-ORDS.
        Assert.Equal({"LNOD", c.NodeAt(1150, 1900, 0), "MV", "1", "1", "0", "0", "0", "0", "0"}, Assert.Single(c.Records("LNOD")))
        Assert.Equal(14, c.Records("MNODE").Length)
        ' A run with nothing to report leaves out.rpt empty.
        Assert.Empty(c.Rpt)
    End Sub

    <Fact>
    Public Sub ListOfTwoPcfsGoesIntoOneNeutralFile()
        ' The first file ends in blank lines.
        Dim c As New Conversion("PIPELINE-REFERENCE A
PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100


", "PIPELINE-REFERENCE B
PIPE
    END-POINT 1000 0 0 100
    END-POINT 2000 0 0 100
")
        ' The UNITS line is written once for the whole list, not once per PCF.
        Assert.Single(c.N.Where(Function(l) l.StartsWith("UNITS,")))
        Dim pipes = c.Records("PI")
        Assert.Equal({"A", "B"}, pipes.Select(Function(f) f(2)))
        ' The second file's pipe starts at the node where the first one's ends.
        Assert.Equal(pipes(0)(6), pipes(1)(5))
        ' The shared point 1000,0,0 is one node, so three nodes cover both files.
        Assert.Equal(3, c.Records("MNODE").Length)
        Assert.Empty(c.Rpt)
    End Sub

    <Fact>
    Public Sub ListWithAnUnreadablePcfWritesNoNeutralFile()
        Dim c As New Conversion("PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100
", "PIPELINE-REFERENCE B
    PIPELINE-TEMP HOT
PIPE
    END-POINT 1000 0 0 100
    END-POINT 2000 0 0 100
")
        ' The second file's non-numeric PIPELINE-TEMP fails the read, and then no OUT.N is written
        ' at all, not even for the readable first file.
        Assert.Empty(c.N)
        Assert.EndsWith("Unable to Read pcf file. Conversion Failed.", c.Rpt(5))
    End Sub

    <Fact>
    Public Sub OutputMayHaveAnyNameAndGravityMayBeLeftOut()
        Const OnePipe As String = "PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100
"
        ' Without SPGRAVITY the load records carry 0.
        Dim noGravity As New Conversion("out.n", {OnePipe})
        ' MLOAD card "6" records end in the specific gravity, which is 0 when the argument has
        ' none.
        Assert.Equal("0", Assert.Single(noGravity.Records("MLOAD").Where(Function(f) f(3) = "6")).Last())
        ' The report is OUT.N with its extension changed to .rpt.
        Dim pdn As New Conversion("out.pdn;1.0", {OnePipe})
        ' Any OUT.N name works: gravity 1.0 reaches card "6" and the report still lands in
        ' out.rpt, which Conversion always reads.
        Assert.Equal("1", Assert.Single(pdn.Records("MLOAD").Where(Function(f) f(3) = "6")).Last())
        Assert.Empty(pdn.Rpt)
    End Sub

    <Fact>
    Public Sub LoadCasesComeFromPipelineTempAndPres()
        ' A new pressure at the same temperature opens a second case; a new temperature a third.
        Dim c As New Conversion("PIPELINE-REFERENCE A
    PIPELINE-TEMP 150
    PIPELINE-PRES 10
PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100
PIPELINE-REFERENCE B
    PIPELINE-TEMP 150
    PIPELINE-PRES 12
PIPE
    END-POINT 1000 0 0 100
    END-POINT 2000 0 0 100
PIPELINE-REFERENCE C
    PIPELINE-TEMP 20
PIPE
    END-POINT 2000 0 0 100
    END-POINT 3000 0 0 100
")
        Dim cases = c.Records("MLOAD").Where(Function(f) f(3) = "3").ToArray()
        ' Reference C has no PIPELINE-PRES, so its case shows pressure 0 rather than keeping 12
        ' from B.
        Assert.Equal({"10,150", "12,150", "0,20"}, cases.Select(Function(f) f(8) & "," & f(9)))
        ' Each pipe refers to the case that was current when it was read.
        Assert.Equal(cases.Select(Function(f) f(1)), c.Records("MPROP").Where(Function(f) f(3) = "3").Select(Function(f) f(9)))

        ' Without PIPELINE-TEMP the first component opens one case at 0.
        Dim ambient As New Conversion("PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100
")
        ' With no temperature or pressure given, the single case holds 0 and 0.
        Assert.Equal({"0", "0"}, Assert.Single(ambient.Records("MLOAD").Where(Function(f) f(3) = "3")).Skip(8))
    End Sub

    <Theory>
    <InlineData("MM", 4, 6)>
    <InlineData("INCH", 0.15, 0.25)>
    Public Sub NodesMergeWithinTolerance(ByVal units As String, ByVal near As Double, ByVal far As Double)
        ' Tolerance is 5 in millimetres and 0.2 in inches.
        Dim c As New Conversion("UNITS-CO-ORDS " & units & "
PIPE
    END-POINT 0 0 0 100
    END-POINT 100 0 0 100
PIPE
    END-POINT " & (100 + near) & " 0 0 100
    END-POINT 200 0 0 100
PIPE
    END-POINT " & (200 + far) & " 0 0 100
    END-POINT 300 0 0 100
")
        Dim pipes = c.Records("PI")
        Assert.Equal(pipes(0)(6), pipes(1)(5))
        Assert.NotEqual(pipes(1)(6), pipes(2)(5))
        ' Nodes are 0, the merged 100, 200, 200 plus far, and 300: five in all, written as MNODE
        ' or NODE depending on the units.
        Assert.Equal(5, c.N.Where(Function(l) l.StartsWith("MNODE,") Or l.StartsWith("NODE,")).Count())
    End Sub

    <Theory>
    <InlineData("INCH-SIXTEENTHS", "INCH", "KGS", "UNITS, IN, LB", "PROP", 6, 22.0462)>
    <InlineData("INCH", "MM", "LBS", "UNITS, MM, KG", "MPROP", 2438.4, 4.5359)>
    <InlineData("INCH", "INCH", "", "UNITS, IN, LB", "PROP", 96, 22.0462)>
    <InlineData("MM", "MM-HUNDREDTHS", "KGS", "UNITS, MM, KG", "MPROP", 96, 10)>
    Public Sub UnitsSetTheRecordsAndScaleBoresAndWeights(ByVal bore As String, ByVal coords As String, ByVal weight As String,
                                                         ByVal unitsLine As String, ByVal prop As String, ByVal ns As Double, ByVal wt As Double)
        ' Without UNITS-WEIGHT, weights are in kilograms.
        Dim c As New Conversion("UNITS-BORE " & bore & "
UNITS-CO-ORDS " & coords & "
" & If(weight = "", "", "UNITS-WEIGHT " & weight & vbLf) & "PIPE
    END-POINT 0 0 0 96
    END-POINT 1000 0 0 96
    WEIGHT 10
")
        Assert.Contains(unitsLine, c.N)
        Dim props = c.Records(prop)
        ' Weight is field 5 of the first property record and bore is field 4 of the second,
        ' checked to four decimals.
        Assert.Equal(wt, Val(props(0)(5)), 4)
        Assert.Equal(ns, Val(props(1)(4)), 4)
        ' Co-ordinates stay in the units of the file, but hundredths become millimetres.
        Assert.NotEqual("", c.NodeAt(If(coords = "MM-HUNDREDTHS", 10, 1000), 0, 0))
    End Sub

    <Fact>
    Public Sub PipesBreakAtOletAndSupportPoints()
        ' The support at the olet's centre breaks nothing more; an end position is a support of its own type.
        Dim c As New Conversion("PIPE
    END-POINT 0 0 0 100
    END-POINT 3000 0 0 100
OLET
    CENTRE-POINT 1000 0 0
    BRANCH1-POINT 1000 100 0 25
SUPPORT
    CO-ORDS 2000 0 0 0
SUPPORT
    CO-ORDS 1000 0 0 0
END-POSITION-OPEN
    CO-ORDS 3000 0 0 0
    SKEY X
")
        Dim ends = {c.NodeAt(0, 0, 0), c.NodeAt(1000, 0, 0), c.NodeAt(2000, 0, 0), c.NodeAt(3000, 0, 0)}
        ' Sorted because write order is not under test; the olet's branch becomes a PI from its
        ' centre node to the node at the branch point.
        Assert.Equal({ends(0) & "-" & ends(1), ends(1) & "-" & c.NodeAt(1000, 100, 0), ends(1) & "-" & ends(2), ends(2) & "-" & ends(3)},
                     c.Records("PI").Select(Function(f) f(5) & "-" & f(6)).OrderBy(Function(s) s))
        ' The second support at 1000,0,0 adds an HA record with an empty type but no new break;
        ' the end position reads "NoSupp" even though its SKEY is X.
        Assert.Equal({ends(1) & ":OLET", ends(2) & ":", ends(1) & ":", ends(3) & ":NoSupp"},
                     c.Records("HA").Select(Function(f) f(5) & ":" & f(7)))

        ' A support on a sloping pipe breaks it too.
        Dim sloping As New Conversion("PIPE
    END-POINT 0 0 0 100
    END-POINT 0 1000 2000 100
SUPPORT
    CO-ORDS 0 500 1000 0
")
        ' The support at the midpoint of a pipe that slopes in y and z still splits it in two.
        Assert.Equal(2, sloping.Records("PI").Length)
    End Sub

    <Fact>
    Public Sub ElbowWithSecondCentrePointIsSplitInTwo()
        Dim c As New Conversion("ELBOW
    END-POINT 0 0 0 100
    END-POINT 0 3000 0 100
    CENTRE-POINT 1000 0 0
    CENTRE-POINT 1000 3000 0
")
        ' The split point lies halfway between the two centre points.
        Dim middle As String = c.NodeAt(1000, 1500, 0)
        ' The node at 1000,1500,0 ends the first half and starts the second; each half takes one
        ' centre point as its third node.
        Assert.Equal({c.NodeAt(0, 0, 0) & "," & middle & "," & c.NodeAt(1000, 0, 0), middle & "," & c.NodeAt(0, 3000, 0) & "," & c.NodeAt(1000, 3000, 0)},
                     c.Records("EL").Select(Function(f) f(5) & "," & f(6) & "," & f(7)))
    End Sub

    <Fact>
    Public Sub TeeWithMissingEndIsRebuiltThroughItsCentre()
        Dim c As New Conversion("TEE
    END-POINT 0 0 0 100
    CENTRE-POINT 0 300 0
    BRANCH1-POINT 200 300 0 50
")
        ' The missing end is rebuilt by going on past the centre: 0,0,0 through 0,300,0 gives
        ' 0,600,0.
        Assert.Equal(c.NodeAt(0, 600, 0), Assert.Single(c.Records("TW"))(6))
        Assert.Equal("100", c.Records("MPROP").Single(Function(f) f(3) = "4")(4))
        ' The rebuild is reported word for word with the centre point's co-ordinates.
        Assert.Contains("END-POINT of TEE with CENTRE-POINT at (0,300,0) is not available. Hence, computed using the direction and the distance between END-POINT and CENTRE-POINT.", c.Rpt)
    End Sub

    <Fact>
    Public Sub ShortEndPointAndUnknownItem()
        ' A gasket with an end point that has no size is reported and left out; a flange keeps it.
        Dim c As New Conversion("PIPE
    END-POINT 0 0 0 100
    END-POINT 1000 0 0 100
GASKET
    END-POINT 1000 0 0
    UCI G-1
FLANGE
    END-POINT 1000 0 0
    END-POINT 1100 0 0 100
FOO
    END-POINT 1000 0 0 100
    END-POINT 1010 0 0 100
")
        Assert.Single(c.Records("PI"))
        ' The flange keeps its end point that has no size and spans 1000 to 1100.
        Assert.Equal({c.NodeAt(1000, 0, 0), c.NodeAt(1100, 0, 0)}, Assert.Single(c.Records("FL")).Skip(5))
        ' The nodes are 0, 1000 and 1100; FOO's 1010 point gets no node.
        Assert.Equal(3, c.Records("MNODE").Length)
        Assert.StartsWith("Issues in PCF File: ", c.Rpt(0))
        Assert.Equal({"Unknown Item FOO in line number 10. Hence, this component is excluded from Transfer.",
                      "For Gasket G1 End points are not defined properly. Hence excluded from transfer."},
                     c.Rpt.Skip(1).Where(Function(l) Not l.StartsWith("---")))
    End Sub

End Class
