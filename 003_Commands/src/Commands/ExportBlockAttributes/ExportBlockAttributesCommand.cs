/*
 * Runs the export-block-attributes command. The user picks one or more block instances, chooses
 * columns in a dialog (interactive runs only) and names a CSV file. The chosen attributes of each
 * instance are then written as rows. An ExportBlockAttributesViewModel carries the choices from
 * the dialog to the writer. Interactive runs load its saved settings before the dialog, and every
 * run that reaches a usable file name saves them back before writing. Scripted runs skip both
 * dialogs and read the file name from the command line.
 */
namespace Commands.Commands.ExportBlockAttributes
{
    using Rhino;
    using Rhino.Commands;
    using Rhino.DocObjects;
    using Rhino.FileIO;
    using Rhino.Input;
    using Rhino.Input.Custom;
    using Rhino.UI;
    using System;
    using System.Collections.Generic;
    using System.IO;

    public class ExportBlockAttributesCommand : Command
    {
        public ExportBlockAttributesCommand()
        {
            // Instance holds the most recently constructed command object.
            Instance = this;
        }

        public static ExportBlockAttributesCommand Instance { get; private set; }

        public override string EnglishName => LOC.COMMANDNAME("ExportBlockAttributes");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select blocks with attributes to export", 2736));
            go.GeometryFilter = ObjectType.InstanceReference;
            // A minimum of 1 and a maximum of 0, where 0 means no upper limit on the number of
            // picked blocks.
            go.GetMultiple(1, 0);
            if (go.CommandResult() != Result.Success)
            {
                return go.CommandResult();
            }

            var instanceObjects = new List<InstanceObject>();
            foreach (var objRef in go.Objects())
            {
                var rhObj = objRef.Object();
                // Any pick that doesn't resolve to a block instance fails the whole command, not
                // just that pick.
                if (rhObj == null)
                    return Result.Failure;

                if (rhObj is not InstanceObject instObj)
                    return Result.Failure;

                instanceObjects.Add(instObj);
            }

            if (instanceObjects.Count == 0)
            {
                return Result.Nothing;
            }

            var viewModel = new ExportBlockAttributesViewModel(doc, instanceObjects);
            if (mode == RunMode.Interactive)
            {
                // Settings are loaded before the dialog opens, so the dialog starts with the last
                // saved choices.
                viewModel.GetPersistentSettings(this);
            }

            if (mode == RunMode.Interactive)
            {
                var dialog = new ExportBlockAttributesDialog(viewModel);
                var result = dialog.ShowModal(RhinoEtoApp.MainWindow);
                if (result != Result.Success)
                {
                    return result;
                }
            }

            string name;
            var path = doc.Path;
            const string pathDefaultExt = ".csv";
            string folder;
            string filename;
            // This sets the default target. An unsaved document gets the working folder and a
            // localized untitled name. Otherwise the target is the document's folder and its full
            // path with .csv swapped in, so work\part.3dm gives work\part.csv.
            if (string.IsNullOrEmpty(path))
            {
                folder = Rhino.ApplicationSettings.FileSettings.WorkingFolder;
                filename = Localization.LocalizeString("Untitled.csv", 2737);
            }
            else
            {
                folder = Path.GetDirectoryName(path);
                filename = Path.ChangeExtension(path, pathDefaultExt);
            }

            if (mode == RunMode.Interactive)
            {
                var filter = new Eto.Forms.FileFilter(Localization.LocalizeString("Comma-Separated Value (*.csv)", 2738), pathDefaultExt);
                var saveFileDialog = new Eto.Forms.SaveFileDialog
                {
                    Title = Localization.LocalizeString("Export", 2739),
                    Filters = { filter },
                    Directory = new Uri(folder),
                    FileName = filename,
                };

                var dialogResult = saveFileDialog.ShowDialog(RhinoEtoApp.MainWindow);
                if (dialogResult != Eto.Forms.DialogResult.Ok)
                {
                    return Result.Cancel;
                }

                name = saveFileDialog.FileName;
            }
            else
            {
                // filename may already be a full path, and Path.Combine then returns it unchanged,
                // ignoring folder.
                name = Path.Combine(folder, filename);
                // The true argument accepts an empty response from the command line.
                var getStringResult = RhinoGet.GetString(Localization.LocalizeString("Save file name", 2740), true, ref name);
                if (getStringResult != Result.Success)
                    return getStringResult;
            }

            name = name.Trim();
            if (string.IsNullOrEmpty(name))
                return Result.Nothing;

            // A name with no extension gets .csv, so report becomes report.csv. Any other
            // extension is kept as typed.
            if (!Path.HasExtension(name))
                name = Path.ChangeExtension(name, pathDefaultExt);

            // Settings are saved before writing, so they persist even when the write below fails.
            viewModel.SetPersistentSettings(this);

            var rc = Result.Success;
            try
            {
                var csv = new FileCsvDocument(viewModel.GetHeader());
                foreach (var obj in instanceObjects)
                {
                    var attributes = viewModel.GetBlockAttributes(obj);
                    if (attributes != null)
                    {
                        foreach (var attribute in attributes)
                        {
                            // Each entry returned for a block becomes a new row. Rows are appended
                            // after the last one because RowCount is the next free index.
                            csv.SetRow(csv.RowCount, attribute);
                        }
                    }
                }

                csv.Save(name);
            }
            catch (IOException)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Cannot write to file because it is being used by another process.", 2741));
                rc = Result.Failure;
            }
            catch (Exception ex)
            {
                Rhino.Runtime.HostUtils.ExceptionReport(ex);
                rc = Result.Failure;
            }

            if (rc == Result.Success)
            {
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("File successfully saved as {0}.", 2742), name));
            }

            return rc;
        }
    }
}
