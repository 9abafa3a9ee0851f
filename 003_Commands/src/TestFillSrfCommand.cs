/*
 * Runs the fill-surface workflow for one document at a time, and keeps each document's dialog
 * keyed by runtime serial number so a second run brings it to the front. A scripted run previews
 * through a conduit, gathers constraints, then loops over command-line options until Enter adds
 * the patch (without history) or Cancel ends. An interactive run shows a modeless dialog that
 * restores its position and removes itself from the map when closed. ReplayHistory rebuilds a
 * patch from a history record through a temporary view model when the record's version matches.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

[CommandStyle(Style.Hidden | Style.ScriptRunner)]
public class TestFillSrfCommand : Command
{
    readonly Dictionary<uint, TestFillSrfDialog> _openDialogs = new Dictionary<uint, TestFillSrfDialog>();

    public TestFillSrfCommand()
    {
        Instance = this;
    }

    internal static TestFillSrfCommand Instance { get; private set; }

    internal int HistoryRecordVersion => 17032025;

    public override string EnglishName => "TestFillSrfDialog";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        if (_openDialogs.TryGetValue(doc.RuntimeSerialNumber, out var FillSrfDialog))
        {
            FillSrfDialog.BringToFront();
            return Result.Success;
        }

        FillSrfViewModel vm = new FillSrfViewModel(doc);
        // Registered at once so a repeated run during this one finds it. The interactive branch
        // replaces it.
        FillSrfDialog = new TestFillSrfDialog(vm);
        _openDialogs.Add(doc.RuntimeSerialNumber, FillSrfDialog);

        var result = Result.Success;

        if (mode == RunMode.Scripted)
        {
            // Disposing at the end of the scripted block switches the preview conduit off.
            using var conduit = new FillSrfPreview(vm);
            conduit.Enabled = true;

            var view = new CommandLineView(vm);
            // If gathering the constraints doesn't succeed, the option loop is skipped and its
            // result is returned.
            result = vm.AddConstraints(mode);

            if (result == Result.Success)
            {
                var gc = new GetOption();
                gc.SetCommandPrompt(LOC.STR("FillSrf options"));
                gc.AcceptNothing(true);

                for (; ; )
                {
                    // Options are rebuilt on each pass so they show the view model's current
                    // values.
                    view.BuildCommandLine(gc);

                    GetResult clResult = gc.Get();

                    if (clResult == GetResult.Option)
                    {
                        view.UpdateViewModel(gc);
                    }
                    else if (clResult == GetResult.Cancel)
                    {
                        result = Result.Cancel;
                        break;
                    }
                    else if (clResult == GetResult.Nothing)
                    {
                        // Enter adds the patch only if it exists and is valid. Otherwise the run
                        // ends with Failure.
                        var brep = vm.Patch;

                        if (brep is not null && brep.IsValid)
                        {
                            // History is not set with the preview.
                            doc.Objects.AddBrep(brep);
                            doc.Views.Redraw();
                            result = Result.Success;
                            break;
                        }
                        else
                        {
                            result = Result.Failure;
                            break;
                        }
                    }

                    doc.Views.Redraw();
                }
            }

            // The entry is removed however the scripted loop ended, so the command can run again
            // for this document.
            _openDialogs.Remove(doc.RuntimeSerialNumber);
        }
        else
        {
            FillSrfDialog = new TestFillSrfDialog(vm)
            {
                Title = LOC.STR("Continuous Patch"),
                ShowInTaskbar = false,
            };
            // The indexer is used instead of Add because this key was already added above, and Add
            // would throw.
            _openDialogs[doc.RuntimeSerialNumber] = FillSrfDialog;

            FillSrfDialog.RestorePosition();
            FillSrfDialog.Closing += (sender, e) =>
            {
                // On close the entry is removed, the position is saved, and the views are redrawn
                // so the preview disappears.
                _openDialogs.Remove(vm.Document.RuntimeSerialNumber);
                FillSrfDialog.SavePosition();
                doc.Views.Redraw();

                FillSrfDialog = null;
            };
            FillSrfDialog.Show(doc);
            result = Result.Success;
        }

        return result;
    }

    protected override bool ReplayHistory(ReplayHistoryData replayData)
    {
        // Records written with another version number are refused, and the object's history is not
        // replayed.
        if (replayData.HistoryVersion != HistoryRecordVersion)
            return false;

        // The replay model has preview turned off and is disposed when this method returns.
        using var vm = new FillSrfViewModel(replayData.Document)
        {
            Preview = false,
        };

        return vm.ReplayHistoryRecord(replayData);
    }
}
