// Stands in for Revit's API (Autodesk.Revit.DB.Plumbing and .Fabrication): only the members the add-in
// calls, written from its callers, plus plain constructors and setters to build a model.
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Autodesk.Revit.DB.Plumbing
{
    public class PipeType : ElementType
    {
        public PipeType(Document document) : base(document) { }
    }

    public class Pipe : Element
    {
        public Pipe(Document document, PipeType pipeType) : base(document)
        {
            Category = BuiltInCategory.OST_PipeCurves;
            PipeType = pipeType;
        }
        public PipeType PipeType { get; }
        public MEPSystem MEPSystem { get; set; }
    }

    public class PipingSystem : MEPSystem
    {
        public PipingSystem(Document document, string name) : base(document) { Name = name; }
    }

    public class PipeInsulation : Element
    {
        public PipeInsulation(Document document, ElementId hostElementId) : base(document) { HostElementId = hostElementId; }
        public ElementId HostElementId { get; }
    }
}

namespace Autodesk.Revit.DB.Fabrication
{
    public static class FabricationUtils
    {
        // Revit's own fabrication export is not rebuilt: the file only names the exported parts.
        public static void ExportToPCF(Document document, ICollection<ElementId> ids, string filename)
        {
            File.WriteAllLines(filename, ids.Select(id => "PART " + id + " " + document.GetElement(id)?.Name));
        }
    }
}
