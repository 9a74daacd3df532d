/*
 * Drives PCFExporter's export pieces directly: classifying fittings by connector count, bores and
 * family name, writing the PCF text for elbows, tees, crosses, caps, reducers and pipes, numbering
 * materials, and reading product.ini, config_revit.ini and the installed product. Each test builds
 * elements in TestBase's Doc, calls one exporter method, and checks either the returned text,
 * split into trimmed lines, or the fields and console output the call leaves behind (type, skey,
 * Port, UDP, product and the parameter names). xUnit makes a new instance per test, so a setting
 * such as units does not carry from one test to the next.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Xunit;

namespace EXPORTPCF.Tests
{
    // The code behind the licence check that builds the PCF. Lengths in feet: 0.25 ft radius = 152.4 mm bore.
    public class ExportTests : TestBase
    {
        /// <summary>
        /// Unit facing directions for connectors. With the usual radius of 0.25 ft, a connector's
        /// bore is 0.5 ft, which the default units print as 152.4 mm (0.5 × 304.8).
        /// </summary>
        static readonly XYZ X = new XYZ(1, 0, 0), Y = new XYZ(0, 1, 0);
        readonly PCFExporter exporter;

        public ExportTests()
        {
            // No application or UI objects, only the test document. WEIGHT names the element
            // parameter read for the WEIGHT line, which is why the elbow test's "Weight" parameter
            // appears in the output.
            exporter = new PCFExporter(null, null, Doc) { WEIGHT = "Weight" };
        }

        /// <summary>
        /// Splits the exporter's text on Environment.NewLine and trims each line, so assertions
        /// ignore indentation; the four-space separators inside a line are kept.
        /// </summary>
        static string[] Lines(string text) => text.Split(new[] { Environment.NewLine }, StringSplitOptions.None).Select(l => l.Trim()).ToArray();

        [Theory]
        [InlineData(1, false, "Pipe Cap", "CAP", "KAPF")]
        [InlineData(1, false, "Threaded Plug", "CAP", "PLUG")]
        [InlineData(1, false, "Pipe Support", "SUPPORT", "HANG")]
        [InlineData(2, true, "Reducer", "REDUCER", "RC**")]
        [InlineData(2, true, "Eccentric Reducer", "REDUCER-ECCENTRIC", "RE**")]
        [InlineData(2, false, "Union", "MISC-COMPONENT", "CH**")]
        [InlineData(2, false, "Weld Neck Flange", "FLANGE", "FL**")]
        [InlineData(2, false, "Long Radius 90", "ELBOW", "EL**")]
        [InlineData(2, false, "Elbow", "ELBOW", "EL**")]
        [InlineData(2, false, "Gate Valve", "VALVE", "VL**")]
        [InlineData(2, false, "Coupling", "COUPLING", "CP**")]
        [InlineData(2, false, "Y-Strainer Filter", "FILTER", "FL**")]
        [InlineData(2, false, "Flow Instrument", "INSTRUMENT", "IN**")]
        [InlineData(3, false, "Tee", "TEE", "TE**")]
        [InlineData(3, false, "3-Way Valve", "VALVE-3WAY", "V3**")]
        [InlineData(3, false, "3-Way Instrument", "INSTRUMENT-3WAY", "C3**")]
        [InlineData(4, false, "Cross", "CROSS", "CR**")]
        [InlineData(4, false, "4-Way Valve", "VALVE-4WAY", "V4**")]
        [InlineData(4, false, "4-Way Instrument", "INSTRUMENT-4WAY", "C4**")]
        public void GetFittingTypeFromConnectorsAndNames(int connectors, bool reducing, string family, string type, string skey)
        {
            // Every connector sits at (1,0,0) facing +X. When reducing is set, the second
            // connector (index 1) gets radius 0.125 instead of 0.25, so its bore is 0.25 ft
            // against 0.5 ft. The instance is named "Standard", so the expected type can only come
            // from the family name and the connectors.
            var fitting = Fitting(family, Enumerable.Range(0, connectors).Select(i => (X, X, reducing && i == 1 ? 0.125 : 0.25)).ToArray());
            // A Description parameter that exists but holds null; the expected type and SKEY are
            // still those that follow from the family name.
            fitting.AddParameter("Description", new Parameter((string)null)); // a Description with no value

            // GetFittingType leaves its answer in the exporter's type and skey fields, which are
            // read next.
            exporter.GetFittingType(fitting);

            Assert.Equal(type, exporter.type);
            Assert.Equal(skey, exporter.skey);
        }

        [Fact]
        public void ElbowHasItsCentrePoint()
        {
            // The ends are at (0,1,0) facing −X and at (1,0,0) facing −Y. Lines along those axes
            // through the two ends cross at (1,1,0), which is the expected CENTRE-POINT 304.8
            // 304.8 0 in millimetres.
            var elbow = Fitting("Elbow", (new XYZ(0, 1, 0), X.Negate(), 0.25), (new XYZ(1, 0, 0), Y.Negate(), 0.25));
            // 321.74 × 0.3048 / 9.80665 ≈ 10, so the WEIGHT line reads 10 in kilograms-force.
            elbow.AddParameter("Weight", new Parameter(321.74)); // 10 kgf in kg·ft/s²

            // The first lines are the type keyword, then each END-POINT with x, y, z and bore in
            // mm followed by XX, then the CENTRE-POINT; WEIGHT and SKEY come later, in an order
            // the test does not fix.
            string[] lines = Lines(exporter.GetFittingEndPoints(elbow));

            Assert.Equal(new[] { "ELBOW", "END-POINT    0    304.8    0    152.4    XX", "END-POINT    304.8    0    0    152.4    XX",
                "CENTRE-POINT    304.8    304.8    0" }, lines.Take(4));
            Assert.Contains("WEIGHT    10", lines);
            Assert.Contains("SKEY    EL**", lines);
        }

        // The run's two ends face apart; the third connector, wherever it comes, is the branch.
        [Theory]
        [InlineData(0)]
        [InlineData(1)]
        [InlineData(2)]
        public void TeeFindsItsBranch(int branch)
        {
            // The two run ends face apart along X. Inserting the branch at index 0, 1 or 2 puts it
            // before, between or after them in connector order.
            var ends = new[] { (new XYZ(-1, 0, 0), X.Negate(), 0.25), (new XYZ(1, 0, 0), X, 0.25) }.ToList();
            ends.Insert(branch, (new XYZ(0, 1, 0), Y, 0.125));

            // Whatever the connector order, the run ends come out first and the branch after them
            // as BRANCH1-POINT, with bore 2 × 0.125 ft = 76.2 mm.
            string[] lines = Lines(exporter.GetFittingEndPoints(Fitting("Tee", ends.ToArray())));

            Assert.Equal(new[] { "TEE", "END-POINT    -304.8    0    0    152.4    XX", "END-POINT    304.8    0    0    152.4    XX",
                "BRANCH1-POINT    0    304.8    0    76.2    XX", "CENTRE-POINT    0    0    0" },
                lines.Take(5));
        }

        // Equal bores: the third and fourth connectors are the branches; else the smaller ones are.
        [Theory]
        [InlineData(0.25, "BRANCH1-POINT    304.8    0    0    152.4    XX", "BRANCH2-POINT    -304.8    0    0    152.4    XX")]
        [InlineData(0.125, "BRANCH1-POINT    0    304.8    0    76.2    XX", "BRANCH2-POINT    0    -304.8    0    76.2    XX")]
        public void CrossFindsItsBranches(double radius, string branch1, string branch2)
        {
            // The Y pair comes first with the given radius, and the X pair comes third and fourth
            // at 0.25. At 0.25 all bores are equal, so connectors three and four, (1,0,0) then
            // (−1,0,0), are the branches at x = 304.8 and −304.8. At 0.125 the Y pair is smaller
            // and gives the branches at y = ±304.8, with a 76.2 mm bore.
            var cross = Fitting("Cross", (new XYZ(0, 1, 0), Y, radius), (new XYZ(0, -1, 0), Y.Negate(), radius),
                (new XYZ(1, 0, 0), X, 0.25), (new XYZ(-1, 0, 0), X.Negate(), 0.25));

            string[] lines = Lines(exporter.GetFittingEndPoints(cross));

            Assert.Equal("CROSS", lines[0]);
            // BRANCH1 is the earlier connector of the branch pair in connector order.
            Assert.Equal(new[] { branch1, branch2 }, lines.Where(l => l.StartsWith("BRANCH")));
            // The two connectors not taken as branches still appear as the END-POINT lines.
            Assert.Equal(2, lines.Count(l => l.StartsWith("END-POINT")));
            Assert.Contains("CENTRE-POINT    0    0    0", lines);
        }

        [Fact]
        public void CapGetsAnEndOneBoreBehindIt()
        {
            // One connector at the origin facing +X. The second END-POINT lies one bore (0.5 ft =
            // 152.4 mm) back from it, against the facing direction.
            string[] lines = Lines(exporter.GetFittingEndPoints(Fitting("Cap", (new XYZ(0, 0, 0), X, 0.25))));

            Assert.Equal(new[] { "CAP", "END-POINT    0    0    0    152.4    XX", "END-POINT    -152.4    0    0    152.4    XX" }, lines.Take(3));
            Assert.Contains("SKEY    KAPF", lines);
        }

        // A reducer end with no bore of its own takes the outer diameter of the pipe joined to it.
        [Fact]
        public void EccentricReducerEndWithoutBoreTakesThePipeDiameter()
        {
            // The joined pipe's outer diameter, 0.3 ft, is what the reducer end should report.
            var pipe = new Pipe(Doc, new PipeType(Doc));
            pipe.AddParameter(BuiltInParameter.RBS_PIPE_OUTER_DIAMETER, new Parameter(0.3));
            // The second end has radius 0, so it has no bore of its own.
            var reducer = Fitting("Eccentric Reducer", (new XYZ(0, 0, 0), X.Negate(), 0.25), (new XYZ(1, 0, 0), X, 0));
            // Joins the pipe's connector to the reducer's last connector, the one with radius 0,
            // so the exporter can reach the pipe through AllRefs.
            reducer.MEPModel.ConnectorManager.Connectors.Cast<Connector>().Last().AllRefs.Insert(new Connector(pipe, new XYZ(1, 0, 0), X.Negate(), 0));

            string[] lines = Lines(exporter.GetFittingEndPoints(reducer));

            Assert.Equal("REDUCER-ECCENTRIC", lines[0]);
            // lines[2] is the second END-POINT. Its bore, 0.3 × 304.8 = 91.44 mm, is the pipe's
            // outer diameter.
            Assert.Equal("END-POINT    304.8    0    0    91.44    XX", lines[2]);
        }

        [Theory]
        [InlineData("Metric", "3048", "152.4", "168.28", "7.1")]
        [InlineData("English", "120", "6", "6.63", "0.28")]
        public void GetPipeEndPointsInUnits(string units, string end, string bore, string od, string wt)
        {
            // A 10 ft pipe along X. Metric: 10 × 304.8 = 3048, bore 0.5 × 304.8 = 152.4, OD 0.5521
            // × 304.8 = 168.280… → 168.28, wall 0.0233 × 304.8 = 7.1018… → 7.1. English, in
            // inches: 120, 6, 6.6252 → 6.63 and 0.2796 → 0.28. The expected values match rounding
            // to two places.
            var pipe = new Pipe(Doc, new PipeType(Doc)) { Location = new LocationCurve(new Curve(new XYZ(0, 0, 0), new XYZ(10, 0, 0))) };
            // The bore on the END-POINT lines comes from this size (0.5 ft → 152.4), not from the
            // outer diameter.
            pipe.AddParameter(BuiltInParameter.RBS_PIPE_STATIC_SIZE, new Parameter(0.5));
            pipe.AddParameter(BuiltInParameter.RBS_PIPE_OUTER_DIAMETER, new Parameter(0.5521));
            pipe.AddParameter(BuiltInParameter.RBS_PIPE_WALL_THICKNESS, new Parameter(0.0233));
            // units is a plain string; "Metric" and "English" are the two values exercised.
            exporter.units = units;

            Assert.Equal(new[] { "PIPE", "END-POINT    0    0    0    " + bore + "    XX", "END-POINT    " + end + "    0    0    " + bore + "    XX",
                "OUTER-DIAMETER1    " + od, "WALL-THICKNESS1    " + wt, "ITEM-CODE    0" }, Lines(exporter.GetPipeEndPoints(pipe)));
        }

        // From the pipe type, a Material parameter (element or text) or the element's materials;
        // each name numbered once, without case, commas turned to dashes.
        [Fact]
        public void GetMaterialNumbersEachMaterialOnce()
        {
            var steel = new Material(Doc, "Carbon Steel, A106");
            var iron = new Material(Doc, "Cast Iron, Grey");
            var pipeType = new PipeType(Doc);
            pipeType.AddParameter(BuiltInParameter.STRUC_PIPE_MATERIAL, new Parameter(steel.Id));
            var byParameter = new Element(Doc);
            byParameter.AddParameter("Material", new Parameter(iron.Id));
            var byMaterials = new Element(Doc);
            byMaterials.AddMaterialId(steel.Id);
            var byText = new Element(Doc);
            byText.AddParameter("Material", new Parameter("CAST IRON- GREY"));
            var byNewText = new Element(Doc);
            byNewText.AddParameter("Material", new Parameter("PVC"));
            string[] materials = new string[0];

            // materials starts empty and grows through ref as new names appear. Each call returns
            // the index of its element's material name in that array.
            var numbers = new Element[] { new Pipe(Doc, pipeType), new Pipe(Doc, pipeType), byParameter, byMaterials, byText, byNewText, new Element(Doc) }
                .Select(e => exporter.GetMaterial(e, ref materials)).ToArray();

            // Trace: both pipes take steel from their type → 0, and the first adds "Carbon Steel-
            // A106"; the iron parameter adds "Cast Iron- Grey" → 1; the steel material id → 0;
            // "CAST IRON- GREY" matches entry 1 ignoring case → 1; "PVC" is new → 2; an element
            // with no material gives 0.
            Assert.Equal(new[] { 0, 0, 1, 0, 1, 2, 0 }, numbers);
            // Stored names keep the case of their first appearance, with the comma turned into a
            // dash.
            Assert.Equal(new[] { "Carbon Steel- A106", "Cast Iron- Grey", "PVC" }, materials);
        }

        // product.ini's useport and port_type, overridden by USEPORT and PORT_TYPE.
        [Theory]
        [InlineData("useport=13000\nport_type=tcp", null, null, 13000, false)]
        [InlineData("useport=13000\nport_type=tcp", "14000", "udp", 14000, true)]
        [InlineData("useport=none\nport_type=UDP", null, null, 12000, true)]
        public void ReadProductIniTakesPortAndType(string ini, string useport, string portType, int port, bool udp)
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "product.ini"), ini);
            // TestBase cleared both variables, so a null row leaves them unset; the base class
            // restores the machine's values after the test.
            Environment.SetEnvironmentVariable("USEPORT", useport);
            Environment.SetEnvironmentVariable("PORT_TYPE", portType);

            // Rows: the ini alone gives 13000 over TCP; USEPORT 14000 and PORT_TYPE udp override
            // both; useport=none with no variable gives 12000, and "UDP" in capitals still selects
            // UDP.
            exporter.ReadProductIni(dir);

            Assert.Equal(port, exporter.Port);
            Assert.Equal(udp, exporter.UDP);
            Directory.Delete(dir, true);
        }

        [Fact]
        public void ReadConfigIniNamesTheParameters()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(dir, "Revit"));
            // The keys differ in case and in spaces around the colon, and all three must still be
            // recognised.
            File.WriteAllText(Path.Combine(dir, "Revit", "config_revit.ini"), "Oper Temperature: T_OPER\nOPER PRESSURE : P_OPER\nDry Weight:W_DRY\n");

            // Takes the folder that holds Revit\config_revit.ini, not the file itself.
            exporter.ReadConfigIni(dir);

            Assert.Equal(new[] { "T_OPER", "P_OPER", "W_DRY" }, new[] { exporter.OPER_TEMP, exporter.OPER_PRES, exporter.WEIGHT });
            Directory.Delete(dir, true);
        }

        // The MEP export reads Revit\config_revit.ini; Fabrication does not. No marker: no product.
        [Theory]
        [InlineData(false, "Manuals/PCF.pdf", true, @"SOFTWARE\PCF2KP", PCFExporter.PCF2KP, "T_OPER")]
        [InlineData(true, "Manuals/PCF.pdf", true, @"SOFTWARE\PCF2KP", PCFExporter.PCF2KP, "")]
        [InlineData(false, null, false, null, 0L, "T_OPER")]
        public void InitProductFindsTheInstalledProduct(bool fabrication, string marker, bool found, string product, long pcode, string operTemp)
        {
            // Files go into the folder above EXPORTPCF.dll's folder and are removed when bin is
            // disposed. product.ini is always laid; config_revit.ini is laid only for the MEP
            // rows.
            using (var bin = new BinFolder().Lay("product.ini", "useport=13000\n"))
            {
                if (!fabrication)
                    bin.Lay("Revit/config_revit.ini", "Oper Temperature: T_OPER\n");
                if (marker != null)
                    bin.Lay(marker, "");

                // In these rows, the result is true only when the marker file is present.
                Assert.Equal(found, exporter.InitProduct(fabrication));

                Assert.Equal(product, exporter.product);
                Assert.Equal(pcode, exporter.pcode);
                Assert.Equal(13000, exporter.Port);
                // The Fabrication row keeps OPER_TEMP at its starting empty value. The row without
                // a marker still reads config_revit.ini and product.ini.
                Assert.Equal(operTemp, exporter.OPER_TEMP);
                // When the product is found, nothing is written to the console. When it is not
                // found, the title Error and the message are written, each followed by a newline.
                Assert.Equal(found ? "" : "Error" + Environment.NewLine + "Cannot determine the Product. Contact Program vendor for details" + Environment.NewLine, Output.ToString());
            }
        }
    }
}
