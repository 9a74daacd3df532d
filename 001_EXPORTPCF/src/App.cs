/*
 * Adds a Revit ribbon panel with two push buttons and defines the two commands they launch. On
 * startup, App picks a tab name by looking for an executable in the parent of the assembly's
 * folder. It then creates the tab and a panel, and binds each button to a command class in this
 * same assembly by its full type name. Each command builds a PCFExporter from the active document
 * and runs either the MEP-system export or the fabrication export.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Media.Imaging;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace EXPORTPCF
{
    public class App : IExternalApplication
    {
        public Result OnStartup(UIControlledApplication application)
        {
            string AssemblyLocation = Assembly.GetExecutingAssembly().Location;
            // Goes one folder up from the folder holding this DLL: an assembly at
            // C:\X\bin\Addin\EXPORTPCF.dll gives C:\X\bin.
            string binFolder = Directory.GetParent(Path.GetDirectoryName(AssemblyLocation)).FullName;
            string MyTabName = "CAEPIPE 3D+";
            if (File.Exists(binFolder + @"\checkSTRESS.exe"))
                MyTabName = "checkSTRESS";

            // CreateRibbonTab throws if a tab with this name already exists, so the empty catch
            // lets the panel still be added to that existing tab.
            try
            {
                application.CreateRibbonTab(MyTabName);
            }
            catch { }

            RibbonPanel ribbonPanel = application.CreateRibbonPanel(MyTabName, "Export PCF");

            // The last argument must match the command's namespace-qualified type name, or Revit
            // cannot resolve the command when the button is pressed.
            PushButtonData mpbdData = new PushButtonData("Plumbing", "MEP System", AssemblyLocation, "EXPORTPCF.ExportPCFCommand");
            PushButton mpb = ribbonPanel.AddItem(mpbdData) as PushButton;

            PushButtonData fpbdData = new PushButtonData("Fabrication", "Fabrication", AssemblyLocation, "EXPORTPCF.FabExportPCFCommand");
            PushButton fpb = ribbonPanel.AddItem(fpbdData) as PushButton;

            // set image
            string thisAssemblypath = Path.GetDirectoryName(AssemblyLocation);
            // Both icon files are read from the folder holding this assembly.
            Uri uriImage1 = new Uri(Path.Combine(thisAssemblypath, "Icon32.png"));
            BitmapImage largeImage = new BitmapImage(uriImage1);
            mpb.LargeImage = largeImage;
            fpb.LargeImage = largeImage;

            Uri uriImage2 = new Uri(Path.Combine(thisAssemblypath, "Icon16.png"));
            BitmapImage Image = new BitmapImage(uriImage2);
            mpb.Image = Image;
            fpb.Image = Image;

            mpb.ToolTip = "Export PCF from MEP System";
            fpb.ToolTip = "Export PCF from Fabriation System";

            return Result.Succeeded;
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            return Result.Succeeded;
        }

    }


    /// <summary>
    /// In Manual mode Revit opens no transaction, so any model change made during export must start
    /// its own.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    public class ExportPCFCommand : IExternalCommand
    {
        public Result Execute(
          ExternalCommandData commandData,
          ref string message,
          Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                UIApplication uiapp = commandData.Application;
                UIDocument uidoc = uiapp.ActiveUIDocument;
                Document document = uidoc.Document;
                // Both commands build the exporter the same way and differ only in the export
                // method they call.
                PCFExporter pcfExporter = new PCFExporter(uiapp, uidoc, document);
                pcfExporter.ExportPCFMEPSystem();
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Shows the full exception text, including the stack trace, and returns Failed so
                // Revit treats the command as not completed.
                TaskDialog.Show("PCF Export Error", ex.ToString());
                return Result.Failed;
            }
        }
    }

    [TransactionAttribute(TransactionMode.Manual)]
    public class FabExportPCFCommand : IExternalCommand
    {
        public Result Execute(
          ExternalCommandData commandData,
          ref string message,
          Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                UIApplication uiapp = commandData.Application;
                UIDocument uidoc = uiapp.ActiveUIDocument;
                Document document = uidoc.Document;
                PCFExporter pcfExporter = new PCFExporter(uiapp, uidoc, document);
                pcfExporter.ExportPCFFabSystem();
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                TaskDialog.Show("PCF Export Error", ex.ToString());
                return Result.Failed;
            }
        }
    }

}
