/*
 * Selects objects by named selection. In interactive mode it shows a semi-modal dialog around
 * NamedSelectionsPanel, preselecting entries for the current selection. On OK it keeps whatever
 * the dialog selected. Otherwise it restores the selection that existed before, including selected
 * sub-objects, and returns Cancel. In scripted mode it loads the saved named selections, prompts
 * for a name and selects it.
 */
using System;
using System.Linq;
using Commands.UI;
using Eto.Drawing;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Forms;
using Commands.ViewModels;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner | Style.Transparent)]
    public class SelNamedSelectionCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("SelNamedSelection");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // RuntimeData creates the view model only on first use for this document and returns
            // the same one afterwards, so its state is shared across runs.
            var vm = doc.RuntimeData.GetValue(typeof(NamedSelectionsViewModel), rhinoDoc => new NamedSelectionsViewModel(doc.RuntimeSerialNumber)) as NamedSelectionsViewModel;
            if (mode == RunMode.Interactive)
            {
                // Snapshots the selection before the dialog can change it, so a cancel can restore
                // it. Passing true to IsSelected also counts objects that have only sub-objects
                // selected.
                var objects = doc.Objects.GetObjectList(new ObjectEnumeratorSettings {NormalObjects = true, IncludeGrips = true, ReferenceObjects = true, IncludeLights = true});
                var selected = objects.Where(i => i.IsSelected(true) > 0)
                                .Select(i => new {Object = i, SubObjects = i.GetSelectedSubObjects()})
                                .ToList();
                var panel = new NamedSelectionsPanel(doc.RuntimeSerialNumber);
              
                var dlg = new CommandDialog
                {
                    Title = Localization.LocalizeString("Named Selections", 1943),
                    Content = panel,
                    Buttons = CommandDialog.ShowButtons.OkCancel,
                    Resizable = true,
                    MinimumSize = new Size(300,430),
                    Size = new Size(300,430)
                };
         
                // Preselection waits for LoadComplete so the panel is built before it is asked to
                // mark entries.
                dlg.LoadComplete += (sender, e) => panel.PreselectNamedSelections(selected.Select(s => s.Object.Id).ToList());
                dlg.Closed += (sender, e) => panel.PanelClosing(doc.RuntimeSerialNumber, false);
                // SelectInPlace is on only while the dialog is open. The finally block turns it
                // off even if showing the dialog throws.
                vm.SelectInPlace = true;
                Result dialogResult;
                try
                {
                    dialogResult = dlg.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
                }
                finally
                {
                    vm.SelectInPlace = false;
                }

                // On OK, the selection made in the dialog is kept as is.
                if (dialogResult == Result.Success)
                    return Result.Success;

                // Restores the snapshot. Deleted objects are skipped, and objects that had
                // sub-objects selected get back only those components.
                doc.Objects.UnselectAll();
                foreach (var s in selected.Where(s => !s.Object.IsDeleted))
                {
                    if (s.SubObjects != null && s.SubObjects.Any())
                    {
                        foreach(var so in s.SubObjects)
                            s.Object.SelectSubObject(so, true, true);
                    }
                    else
                        s.Object.Select(true);
                }
                doc.Views.Redraw();
                return Result.Cancel;
            }
            // The saved names are loaded before prompting so that SelectNamedSelections can find
            // the typed name.
            vm.ReadSavedNamedSelectionArray();
            var g = new Rhino.Input.Custom.GetString();
            g.SetCommandPrompt(Localization.LocalizeString("Name of selection to select", 2152));
            if (g.Get() != Rhino.Input.GetResult.String)
                return Result.Cancel;

            vm.SelectNamedSelections(g.StringResult());
            return Result.Success;
        }
    }
}
