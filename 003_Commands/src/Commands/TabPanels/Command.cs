/*
 * Provides two Rhino commands. WorkspacesCommand restores a named window layout: run interactively
 * it opens the layouts dialog, and scripted it prompts on the command line. That prompt loops over
 * the List, Default and Import options until a name is typed, Default is picked, an import fails
 * or the prompt is left. TestHotReloadCommand is hidden and flips a boolean in the persistent app
 * settings on each run. It then asks for a restart.
 */
namespace Commands.Commands.TabPanels
{
    public class WorkspacesCommand : Rhino.Commands.Command
    {
        public override string EnglishName { get { return Rhino.UI.LOC.COMMANDNAME("WindowLayout"); } }

        protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
        {
            // Scripted runs cannot use the dialog, so they take the command-line path.
            if (mode == Rhino.Commands.RunMode.Scripted)
                return RunScriptCommand(doc);

            return Rhino.UI.Internal.TabPanels.Controls.WindowLayoutsDialog.Show(doc, null);
        }

        Rhino.Commands.Result RunScriptCommand(Rhino.RhinoDoc doc)
        {
            var gs = new Rhino.Input.Custom.GetString();
            gs.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Window layout to restore", this, 2345));
            // Pressing Enter with no text gives GetResult.Nothing, which falls to the final else,
            // leaves the loop and returns Result.Nothing.
            gs.AcceptNothing(true);

            var list_option = gs.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("List", 2349));
            var default_option = gs.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Default", 2350));
            var import_option = gs.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Import", 2606));
            // List and a successful Import return to the prompt so a layout name can be typed
            // next. A typed name and the Default option end the command.
            for (; ; )
            {
                var gr = gs.Get();
                if (gr == Rhino.Input.GetResult.String)
                {
                    var name = gs.StringResult();
                    var found = Rhino.UI.Internal.TabPanels.WindowLayouts.FromName(name);
                    // An unknown name is reported and ends the command with Failure rather than
                    // prompting again.
                    if (found == null)
                    {
                        Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Window layout \"{0}\" not found.", this, 1849), name);
                        return Rhino.Commands.Result.Failure;
                    }
                    found.Restore(doc, null, true);
                    return Rhino.Commands.Result.Success;
                }
                else if (gr == Rhino.Input.GetResult.Option)
                {
                    var option = gs.Option();
                    if (option is null)
                        return Rhino.Commands.Result.Failure;

                    if (list_option == option.Index)
                        ListWindowLayouts();
                    else if (default_option == option.Index)
                    {
                        // If Default is not a WindowLayout (for example null), nothing is
                        // restored, yet the command still returns Success.
                        if (Rhino.UI.Internal.TabPanels.WindowLayouts.Default is Rhino.UI.Internal.TabPanels.WindowLayout found)
                            found.Restore(doc, null, true);
                        return Rhino.Commands.Result.Success;
                    }
                    else if (import_option == option.Index)
                    {
                        // Only a Success from the import keeps the loop going; Cancel or any other
                        // result is passed straight back as the command result.
                        var rc = ImportWindowLayouts(doc);
                        if (rc != Rhino.Commands.Result.Success)
                            return rc;
                    }
                    else
                        break;
                }
                else
                    break;
            }
            // Reached after Enter, Escape, any other get result or an unrecognised option index.
            return Rhino.Commands.Result.Nothing;
        }

        /// <summary>
        /// Prints the default layouts, then the user layouts, each under its own heading and sorted
        /// alphabetically by name. A heading is skipped when its collection is empty. The caller
        /// ignores the returned Success.
        /// </summary>
        Rhino.Commands.Result ListWindowLayouts()
        {
            if (Rhino.UI.Internal.TabPanels.WindowLayouts.Defaults.Count > 0)
            {
                Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Default window layouts", this, 2579));
                var names = new System.Collections.Generic.List<string>();
                foreach (var item in Rhino.UI.Internal.TabPanels.WindowLayouts.Defaults)
                    names.Add(item.Value.Name);

                names.Sort();
                foreach (var name in names)
                    Rhino.RhinoApp.WriteLine("\t" + name);
            }

            if (Rhino.UI.Internal.TabPanels.WindowLayouts.Items.Count > 0)
            {
                Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("User window layouts", this, 2581));
                var names = new System.Collections.Generic.List<string>();
                foreach (var item in Rhino.UI.Internal.TabPanels.WindowLayouts.Items)
                    names.Add(item.Value.Name);

                names.Sort();
                foreach (var name in names)
                    Rhino.RhinoApp.WriteLine("\t" + name);
            }

            return Rhino.Commands.Result.Success;
        }

        /// <summary>
        /// Gets a file name either as typed text (trimmed) or from a Browse dialog filtered to .rhw
        /// files. It then imports it and prints the outcome. Enter and a missing file return
        /// Success so the outer prompt continues, while a dismissed dialog or an escaped prompt
        /// returns Cancel and ends the command.
        /// </summary>
        Rhino.Commands.Result ImportWindowLayouts(Rhino.RhinoDoc doc)
        {
            string filename;

            var gs = new Rhino.Input.Custom.GetString();
            gs.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Window layout file to import", 1850));
            gs.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Browse", 2607));
            gs.AcceptNothing(true);
            var gr = gs.Get();
            if (gr == Rhino.Input.GetResult.String)
                filename = gs.StringResult().Trim();
            else if (gr == Rhino.Input.GetResult.Option)
            {
                var filter = new Eto.Forms.FileFilter(Rhino.UI.Localization.LocalizeString("Rhino Window Layouts", 2346), new[] { ".rhw" });
                using (var dlg = new Eto.Forms.OpenFileDialog())
                {
                    dlg.Title = Rhino.UI.Localization.LocalizeString("Import", 2390);
                    dlg.Filters.Add(filter);
                    dlg.CurrentFilter = filter;
                    if (dlg.ShowDialog(Rhino.UI.RhinoEtoApp.MainWindow) != Eto.Forms.DialogResult.Ok)
                        return Rhino.Commands.Result.Cancel;
                    filename = dlg.FileName;
                }
            }
            else if (gr == Rhino.Input.GetResult.Nothing)
                return Rhino.Commands.Result.Success;
            else
                return Rhino.Commands.Result.Cancel;

            // A blank name, or one that trims to nothing, imports nothing and goes back to the
            // outer prompt.
            if (string.IsNullOrEmpty(filename))
                return Rhino.Commands.Result.Success;

            if (System.IO.File.Exists(filename) == false)
            {
                Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Window layout file \"{0}\" not found.", 2427), filename);
                return Rhino.Commands.Result.Success;
            }

            var layout = Rhino.UI.Internal.TabPanels.WindowLayouts.Import(filename, doc);
            // A null layout from Import means the file could not be read as a layout. This is only
            // reported; the result stays Success.
            if (layout is null)
                Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Unable to import window layout file \"{0}\".", 2604), filename);
            else
                Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Window layout \"{0}\" imported.", 2605), layout.Name);

            return Rhino.Commands.Result.Success;
        }
    }

    /// <summary>
    /// Hidden style keeps this command out of the command name lists.
    /// </summary>
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
    public class TestHotReloadCommand : Rhino.Commands.Command
    {
        public override string EnglishName => "TestHotReload";

        const string Key = "Rhino.Options.EnableHotReload";
        bool UseHotReload
        {
            // A missing or unreadable setting counts as disabled.
            get => Rhino.PersistentSettings.RhinoAppSettings.TryGetBool(Key, out var b) && b;
            set => Rhino.PersistentSettings.RhinoAppSettings.SetBool(Key, value);
        }

        /// <summary>
        /// Each run flips the stored flag and prints the new state. Nothing changes in the running
        /// session, so the message asks for a restart.
        /// </summary>
        protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode runMode)
        {
            if (UseHotReload == true)
            {
                UseHotReload = false;
                Rhino.RhinoApp.WriteLine("HotReload is disabled");
            }
            else
            {
                UseHotReload = true;
                Rhino.RhinoApp.WriteLine("HotReload is enabled");
            }
            Rhino.RhinoApp.WriteLine("Please restart Rhino");
            return Rhino.Commands.Result.Success;
        }
    }
}
