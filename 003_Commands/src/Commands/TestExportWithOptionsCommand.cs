/*
 * Exports the document to a DWG file with explicit options. The user confirms a save path,
 * pre-filled as "test2007.dwg"; cancelling returns Cancel. The options set the target version and
 * flatten, surface and mesh export modes. They are converted to a dictionary and passed with the
 * chosen path to the document's Export.
 */
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.UI;
using System;
using System.Linq;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestExportWithOptionsCommand : Command
    {
        public override string EnglishName => "TestExportWithOptions";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            Eto.Forms.SaveFileDialog saveDialog = new Eto.Forms.SaveFileDialog();
            saveDialog.FileName = @"test2007.dwg";
            if ( Eto.Forms.DialogResult.Ok != saveDialog.ShowDialog(RhinoEtoApp.MainWindow))
                return Result.Cancel;

            FileDwgWriteOptions options = new FileDwgWriteOptions();
            options.Version = FileDwgWriteOptions.AutocadVersion.Acad2007;

            // default value
            options.Flatten = FileDwgWriteOptions.FlattenMode.Never;
            options.ExportSurfacesAs = FileDwgWriteOptions.ExportSurfaceMode.As3DFace;
            options.ExportMeshesAs = FileDwgWriteOptions.ExportMeshMode.AsGroupOfFaces;

            // Export takes the options as a dictionary rather than the options object, so they are
            // converted here.
            var dictionary = options.ToDictionary();

            doc.Export(saveDialog.FileName, dictionary);

            // Success is returned regardless of what Export reports.
            return Result.Success;
        }
    }
}
