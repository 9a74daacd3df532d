// Host example: does what Revit does when one of the add-in's buttons is pressed, with the Revit
// stand-in. It builds a small model, loads EXPORTPCF.dll from the add-in's folder, runs the command
// class named on the command line and prints the Result. Dialogs read their answers from standard input.
using System;
using System.IO;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.WriteLine("usage: HostExample.exe EXPORTPCF.ExportPCFCommand|EXPORTPCF.FabExportPCFCommand");
            return 2;
        }
        Document doc = BuildModel();
        string addin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "Addin", "EXPORTPCF.dll"));
        IExternalCommand command = (IExternalCommand)Activator.CreateInstance(Assembly.LoadFrom(addin).GetType(args[0], true));
        string message = "";
        Result result = command.Execute(new ExternalCommandData(new UIApplication(new UIDocument(doc))), ref message, new ElementSet());
        Console.WriteLine("Result: " + result);
        return result == Result.Succeeded ? 0 : 1;
    }

    // Revit's internal units: feet, kelvin, kg/(ft·s²) for pressure, kg·ft/s² for force.
    static Document BuildModel()
    {
        Document doc = new Document();
        PipingSystem system = new PipingSystem(doc, "CW-100");
        system.AddParameter("Temperature", new Parameter(333.15));   // 60 °C
        system.AddParameter("Pressure", new Parameter(304800.0));    // 10 bar
        Material steel = new Material(doc, "Carbon Steel, A106");
        Material iron = new Material(doc, "Cast Iron");
        PipeType pipeType = new PipeType(doc);
        pipeType.AddParameter(BuiltInParameter.STRUC_PIPE_MATERIAL, new Parameter(steel.Id));

        Pipe pipe1 = MakePipe(doc, pipeType, system, new XYZ(0, 0, 0), new XYZ(4, 0, 0));
        Pipe pipe2 = MakePipe(doc, pipeType, system, new XYZ(7, 0, 0), new XYZ(10, 0, 0));
        MakeFitting(doc, BuiltInCategory.OST_PipeAccessory, "Gate Valve", system, steel,
            (new XYZ(4, 0, 0), new XYZ(-1, 0, 0), pipe1), (new XYZ(5, 0, 0), new XYZ(1, 0, 0), null));
        MakeFitting(doc, BuiltInCategory.OST_PipeFitting, "Tee", system, iron,
            (new XYZ(5, 0, 0), new XYZ(-1, 0, 0), null), (new XYZ(7, 0, 0), new XYZ(1, 0, 0), pipe2), (new XYZ(6, 1, 0), new XYZ(0, 1, 0), null));
        MakeFitting(doc, BuiltInCategory.OST_PipeFitting, "Elbow", system, iron,
            (new XYZ(10, 0, 0), new XYZ(-1, 0, 0), pipe2), (new XYZ(11, 1, 0), new XYZ(0, 1, 0), null));

        new FabricationPart(doc, 1) { Name = "Straight" };
        new FabricationPart(doc, 1) { Name = "Elbow" };
        return doc;
    }

    static Pipe MakePipe(Document doc, PipeType type, PipingSystem system, XYZ start, XYZ end)
    {
        Pipe pipe = new Pipe(doc, type) { MEPSystem = system, Location = new LocationCurve(new Curve(start, end)) };
        pipe.AddParameter(BuiltInParameter.RBS_PIPE_STATIC_SIZE, new Parameter(0.5));         // 152.4 mm
        pipe.AddParameter(BuiltInParameter.RBS_PIPE_OUTER_DIAMETER, new Parameter(0.5521));   // 168.3 mm
        pipe.AddParameter(BuiltInParameter.RBS_PIPE_WALL_THICKNESS, new Parameter(0.0233));   // 7.1 mm
        return pipe;
    }

    // Each end: its point, the direction it faces, and the pipe joined there (or none).
    static FamilyInstance MakeFitting(Document doc, BuiltInCategory category, string family, PipingSystem system, Material material,
        params (XYZ origin, XYZ outward, Pipe pipe)[] ends)
    {
        FamilyInstance fitting = new FamilyInstance(doc, category, new FamilySymbol(doc, new Family(doc, family), "Standard")) { Name = family };
        fitting.AddParameter("Material", new Parameter(material.Id));
        fitting.AddParameter("Weight", new Parameter(321.74));   // 10 kgf
        foreach (var end in ends)
        {
            Connector connector = new Connector(fitting, end.origin, end.outward, 0.25) { MEPSystem = system };
            if (end.pipe != null)
                connector.AllRefs.Insert(new Connector(end.pipe, end.origin, end.outward.Negate(), 0.25));
        }
        return fitting;
    }
}
