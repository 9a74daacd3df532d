// Stands in for Revit's API (Autodesk.Revit.DB): only the members the add-in calls, written from its
// callers, plus plain constructors and setters to build a model. Lengths are in feet as in Revit.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class XYZ
    {
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public static XYZ operator +(XYZ a, XYZ b) => new XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static XYZ operator -(XYZ a, XYZ b) => new XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static XYZ operator *(double s, XYZ a) => a.Multiply(s);
        public XYZ Add(XYZ b) => this + b;
        public XYZ Multiply(double s) => new XYZ(X * s, Y * s, Z * s);
        public XYZ Negate() => Multiply(-1);
        public double DotProduct(XYZ b) => X * b.X + Y * b.Y + Z * b.Z;
        public XYZ CrossProduct(XYZ b) => new XYZ(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X);
        public double GetLength() => Math.Sqrt(DotProduct(this));
        public XYZ Normalize() => Multiply(1 / GetLength());
        public double DistanceTo(XYZ b) => (this - b).GetLength();
        public double AngleTo(XYZ b) => Math.Acos(Math.Max(-1, Math.Min(1, DotProduct(b) / (GetLength() * b.GetLength()))));
    }

    public class Transform
    {
        internal Transform(XYZ basisZ) { BasisZ = basisZ; }
        public XYZ BasisZ { get; }
    }

    // A unit is a scale and an offset from Revit's internal units
    // (feet; kelvin; pressure in kg/(ft·s²); force in kg·ft/s²).
    public class ForgeTypeId
    {
        internal readonly double Scale, Offset;
        internal ForgeTypeId(double scale, double offset) { Scale = scale; Offset = offset; }
    }

    public static class UnitTypeId
    {
        public static ForgeTypeId Millimeters { get; } = new ForgeTypeId(304.8, 0);
        public static ForgeTypeId Inches { get; } = new ForgeTypeId(12, 0);
        public static ForgeTypeId Celsius { get; } = new ForgeTypeId(1, -273.15);
        public static ForgeTypeId Fahrenheit { get; } = new ForgeTypeId(1.8, -459.67);
        public static ForgeTypeId Bars { get; } = new ForgeTypeId(1 / 0.3048 / 1e5, 0);
        public static ForgeTypeId PoundsForcePerSquareInch { get; } = new ForgeTypeId(1 / 0.3048 / 6894.757293168, 0);
        public static ForgeTypeId KilogramsForce { get; } = new ForgeTypeId(0.3048 / 9.80665, 0);
        public static ForgeTypeId PoundsForce { get; } = new ForgeTypeId(0.3048 / 4.4482216152605, 0);
    }

    public static class UnitUtils
    {
        public static double ConvertFromInternalUnits(double value, ForgeTypeId unitTypeId) => value * unitTypeId.Scale + unitTypeId.Offset;
    }

    public class ElementId
    {
        readonly long value;
        public ElementId(long id) { value = id; }
        public static ElementId InvalidElementId { get; } = new ElementId(-1);
        public override bool Equals(object obj) => obj is ElementId other && other.value == value;
        public override int GetHashCode() => value.GetHashCode();
        public override string ToString() => value.ToString();
        public static bool operator ==(ElementId a, ElementId b) => Equals(a, b);
        public static bool operator !=(ElementId a, ElementId b) => !Equals(a, b);
    }

    public class ElementSet { }

    public enum BuiltInCategory { INVALID = -1, OST_PipeCurves, OST_PipeFitting, OST_PipeAccessory }

    public enum BuiltInParameter { STRUC_PIPE_MATERIAL, RBS_PIPE_OUTER_DIAMETER, RBS_PIPE_WALL_THICKNESS, RBS_PIPE_STATIC_SIZE }

    public enum StorageType { Double, String, ElementId }

    public class Parameter
    {
        readonly object value;
        public Parameter(double value) { this.value = value; StorageType = StorageType.Double; }
        public Parameter(string value) { this.value = value; StorageType = StorageType.String; }
        public Parameter(ElementId value) { this.value = value; StorageType = StorageType.ElementId; }
        public StorageType StorageType { get; }
        public double AsDouble() => value is double d ? d : 0;
        public string AsString() => value as string;
        public ElementId AsElementId() => value as ElementId;
    }

    public class Document
    {
        internal readonly List<Element> Elements = new List<Element>();
        public Element GetElement(ElementId id) => Elements.FirstOrDefault(e => e.Id == id);
        public Element GetElement(Reference reference) => GetElement(reference.ElementId);
    }

    public class Reference
    {
        internal Reference(Element element) { ElementId = element.Id; }
        public ElementId ElementId { get; }
    }

    // An element registers itself in its document when it is made.
    public class Element
    {
        readonly Dictionary<string, Parameter> named = new Dictionary<string, Parameter>();
        readonly Dictionary<BuiltInParameter, Parameter> builtIn = new Dictionary<BuiltInParameter, Parameter>();
        readonly List<ElementId> materialIds = new List<ElementId>();
        internal BuiltInCategory Category = BuiltInCategory.INVALID;

        public Element(Document document)
        {
            Document = document;
            document.Elements.Add(this);
            Id = new ElementId(document.Elements.Count);
        }
        public ElementId Id { get; }
        public string Name { get; set; } = "";
        public Document Document { get; }
        public Location Location { get; set; }
        public void AddParameter(string name, Parameter parameter) => named[name] = parameter;
        public void AddParameter(BuiltInParameter id, Parameter parameter) => builtIn[id] = parameter;
        public void AddMaterialId(ElementId id) => materialIds.Add(id);
        public Parameter LookupParameter(string name) => named.TryGetValue(name, out Parameter p) ? p : null;
        public Parameter get_Parameter(BuiltInParameter id) => builtIn.TryGetValue(id, out Parameter p) ? p : null;
        /// <summary>
        /// returnPaintMaterials is ignored in this stub, which returns every added id either way;
        /// Revit returns only paint materials when it is true and only non-paint materials when it
        /// is false.
        /// </summary>
        public ICollection<ElementId> GetMaterialIds(bool returnPaintMaterials) => materialIds.ToList();
    }

    public class ElementType : Element
    {
        public ElementType(Document document) : base(document) { }
    }

    public class Material : Element
    {
        public Material(Document document, string name) : base(document) { Name = name; }
    }

    public class Family : Element
    {
        public Family(Document document, string name) : base(document) { Name = name; }
    }

    public class FamilySymbol : ElementType
    {
        public FamilySymbol(Document document, Family family, string name) : base(document) { Family = family; Name = name; }
        public Family Family { get; }
    }

    public class FamilyInstance : Element
    {
        public FamilyInstance(Document document, BuiltInCategory category, FamilySymbol symbol) : base(document)
        {
            Category = category;
            Symbol = symbol;
        }
        public FamilySymbol Symbol { get; }
        public MEPModel MEPModel { get; } = new MEPModel();
    }

    public class MEPModel
    {
        internal MEPModel() { }
        public ConnectorManager ConnectorManager { get; } = new ConnectorManager();
    }

    public class ConnectorManager
    {
        internal ConnectorManager() { }
        public ConnectorSet Connectors { get; } = new ConnectorSet();
    }

    public class ConnectorSet : IEnumerable
    {
        readonly List<Connector> items = new List<Connector>();
        public int Size => items.Count;
        public void Insert(Connector connector) => items.Add(connector);
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    // A connector made for a family instance joins that instance's connectors.
    public class Connector
    {
        public Connector(Element owner, XYZ origin, XYZ basisZ, double radius)
        {
            Owner = owner;
            Origin = origin;
            CoordinateSystem = new Transform(basisZ);
            Radius = radius;
            (owner as FamilyInstance)?.MEPModel.ConnectorManager.Connectors.Insert(this);
        }
        public Element Owner { get; }
        public XYZ Origin { get; }
        public Transform CoordinateSystem { get; }
        public double Radius { get; }
        public ConnectorSet AllRefs { get; } = new ConnectorSet();
        public MEPSystem MEPSystem { get; set; }
    }

    public class MEPSystem : Element
    {
        public MEPSystem(Document document) : base(document) { }
    }

    public class FabricationPart : Element
    {
        public FabricationPart(Document document, int serviceId) : base(document) { ServiceId = serviceId; }
        public int ServiceId { get; }
    }

    public class Location { }

    public class LocationCurve : Location
    {
        public LocationCurve(Curve curve) { Curve = curve; }
        public Curve Curve { get; }
    }

    public class Curve
    {
        readonly XYZ[] ends;
        public Curve(XYZ start, XYZ end) { ends = new[] { start, end }; }
        public XYZ GetEndPoint(int index) => ends[index];
    }

    public class FilteredElementCollector : IEnumerable<Element>
    {
        IEnumerable<Element> elements;
        /// <summary>
        /// Iterating works in this stub with no filter applied, whereas Revit's collector throws
        /// unless at least one filter has been set.
        /// </summary>
        public FilteredElementCollector(Document document) { elements = document.Elements; }
        public FilteredElementCollector OfCategory(BuiltInCategory category) { elements = elements.Where(e => e.Category == category); return this; }
        public FilteredElementCollector OfClass(Type type) { elements = elements.Where(type.IsInstanceOfType); return this; }
        public FilteredElementCollector WhereElementIsNotElementType() { elements = elements.Where(e => !(e is ElementType)); return this; }
        public IEnumerator<Element> GetEnumerator() => elements.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
