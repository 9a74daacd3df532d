// Stands in for Revit's API (Autodesk.Revit.UI, .UI.Selection, .Attributes, .Exceptions): only the
// members the add-in calls, written from its callers. Dialogs print to the console and read the
// user's choice from standard input.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public enum Result { Succeeded, Failed }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public class ExternalCommandData
    {
        public ExternalCommandData(UIApplication application) { Application = application; }
        public UIApplication Application { get; }
    }

    public class UIApplication
    {
        public UIApplication(UIDocument activeUIDocument) { ActiveUIDocument = activeUIDocument; }
        public UIDocument ActiveUIDocument { get; }
    }

    public class UIDocument
    {
        public UIDocument(Document document) { Document = document; Selection = new Selection.Selection(document); }
        public Document Document { get; }
        public Selection.Selection Selection { get; }
    }

    public class UIControlledApplication
    {
        readonly HashSet<string> tabs = new HashSet<string>();
        public void CreateRibbonTab(string tabName)
        {
            if (!tabs.Add(tabName))
                throw new ArgumentException("The tab " + tabName + " already exists.");
        }
        /// <summary>
        /// Creates the panel for any tab name and allows a repeated panel name, while Revit throws
        /// an ArgumentException when the tab does not exist or the panel name is already taken.
        /// </summary>
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) => new RibbonPanel(tabName, panelName);
    }

    public class RibbonPanel
    {
        internal RibbonPanel(string tabName, string name) { TabName = tabName; Name = name; }
        public string TabName { get; }
        public string Name { get; }
        /// <summary>
        /// Accepts a button whose name is already used in this panel, where Revit throws an
        /// ArgumentException.
        /// </summary>
        public RibbonItem AddItem(PushButtonData itemData) => new PushButton(itemData);
    }

    public class PushButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className)
        {
            Name = name; Text = text; AssemblyName = assemblyName; ClassName = className;
        }
        public string Name { get; }
        public string Text { get; }
        public string AssemblyName { get; }
        public string ClassName { get; }
    }

    public class RibbonItem { }

    public class PushButton : RibbonItem
    {
        internal PushButton(PushButtonData data) { Data = data; }
        public PushButtonData Data { get; }
        public ImageSource LargeImage { get; set; }
        public ImageSource Image { get; set; }
        public string ToolTip { get; set; }
    }

    public enum TaskDialogCommandLinkId { CommandLink1 = 1, CommandLink2, CommandLink3 }

    public enum TaskDialogResult { CommandLink1 = 1, CommandLink2, CommandLink3, Cancel, Close }

    public class TaskDialog
    {
        readonly string title;
        readonly SortedDictionary<int, string> links = new SortedDictionary<int, string>();
        public TaskDialog(string title) { this.title = title; }
        public string MainInstruction { get; set; }
        public void AddCommandLink(TaskDialogCommandLinkId id, string mainInstruction) => links[(int)id] = mainInstruction;

        // Prints the links by number and reads the chosen number; anything else is Cancel.
        public TaskDialogResult Show()
        {
            Console.WriteLine(title);
            Console.WriteLine(MainInstruction);
            foreach (var link in links)
                Console.WriteLine("  " + link.Key + "  " + link.Value);
            string line = Console.In.ReadLine();
            if (int.TryParse(line?.Trim(), out int n) && links.ContainsKey(n))
                return (TaskDialogResult)n;
            return TaskDialogResult.Cancel;
        }

        /// <summary>
        /// Prints the text and returns Close at once without waiting for the user, where Revit
        /// shows a dialog and returns once it is closed.
        /// </summary>
        public static TaskDialogResult Show(string title, string mainInstruction)
        {
            Console.WriteLine(title);
            Console.WriteLine(mainInstruction);
            return TaskDialogResult.Close;
        }
    }
}

namespace Autodesk.Revit.UI.Selection
{
    public enum ObjectType { Element }

    public interface ISelectionFilter
    {
        bool AllowElement(Element elem);
        bool AllowReference(Reference reference, XYZ position);
    }

    // Picking reads element ids (one line, separated by spaces or commas) from standard input;
    // none that exists and passes the filter cancels the pick.
    public class Selection
    {
        readonly Document document;
        internal Selection(Document document) { this.document = document; }

        /// <summary>
        /// Takes the first of all the ids typed and drops the rest, while Revit's pick ends after
        /// the user picks one element.
        /// </summary>
        public Reference PickObject(ObjectType objectType, string statusPrompt) => Pick(null, statusPrompt)[0];
        public IList<Reference> PickObjects(ObjectType objectType, string statusPrompt) => Pick(null, statusPrompt);
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt) => Pick(selectionFilter, statusPrompt);

        IList<Reference> Pick(ISelectionFilter filter, string statusPrompt)
        {
            Console.WriteLine(statusPrompt + " (element ids):");
            List<Reference> picked = (Console.In.ReadLine() ?? "")
                .Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => long.TryParse(s, out long id) ? document.GetElement(new ElementId(id)) : null)
                .Where(e => e != null && (filter == null || filter.AllowElement(e)))
                .Select(e => new Reference(e)).ToList();
            if (picked.Count == 0)
                throw new Autodesk.Revit.Exceptions.OperationCanceledException();
            return picked;
        }
    }
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Manual }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute
    {
        public TransactionAttribute(TransactionMode mode) { Mode = mode; }
        public TransactionMode Mode { get; }
    }
}

namespace Autodesk.Revit.Exceptions
{
    public class OperationCanceledException : Exception
    {
        public OperationCanceledException() : base("The operation was cancelled.") { }
    }
}
