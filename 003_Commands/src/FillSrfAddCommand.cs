/*
 * Adds the fill patch held by a shared FillSrfViewModel to the document as a brep, and does
 * nothing unless a caller has set ViewModel to a model for the same document with a valid patch.
 * The zebra state, the analysis mode and an optional history record are read from the view model
 * before it is reset. The add is wrapped in an undo record. Zebra analysis is then turned on for
 * the new object if needed, and any warning or error text from the view model is echoed to the
 * command line.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Runtime;
using Rhino.UI;

[CommandStyle(Style.Hidden | Style.DoNotRepeat | Style.NotUndoable)]
public class FillSrfAddCommand : Command
{
    public FillSrfAddCommand()
    {
        Instance = this;
    }

    ///<summary>The only instance of the FillSrfAddCommand command.</summary>
    internal static FillSrfAddCommand Instance { get; private set; }

    public override string EnglishName => "FillSrfAdd";

    internal FillSrfViewModel? ViewModel { get; set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        // With no view model, or one bound to another open document, there is nothing to add here,
        // so the command ends quietly with Success.
        if (ViewModel == null || ViewModel.Document.RuntimeSerialNumber != doc.RuntimeSerialNumber)
            return Result.Success;

        var brep = ViewModel?.Patch;
        if (brep is null || !brep.IsValid)
        {
            return Result.Success;
        }

        // Reports whether zebra preview is on and gives back the analysis mode, which is applied
        // to the added object further down.
        var zebra = ViewModel.Zebra(false, out var analysisMode);

        HistoryRecord history = null;
        ObjectAttributes attributes = null;
        if (ApplicationSettings.HistorySettings.RecordingEnabled)
        {
            // The record belongs to TestFillSrfCommand and carries its version number, so that
            // command's ReplayHistory is the one that rebuilds the patch later.
            history = new HistoryRecord(TestFillSrfCommand.Instance, TestFillSrfCommand.Instance.HistoryRecordVersion);
            ViewModel.RecordHistoryRecord(history);
        }

        // Every read the add needs (patch, zebra mode, history) has already been taken into locals
        // before this reset.
        ViewModel.Reset();

        uint? undo = doc.BeginUndoRecord(LOC.STR("FillSrf"));
        var id = doc.Objects.AddBrep(brep, attributes, history, false);

        // An empty Guid means the add failed, so there is no object to put zebra analysis on.
        if (!id.Equals(Guid.Empty))
        {
            if (zebra)
            {
                var objAdded = doc.Objects.Find(id);
                var updatedOptionsObj = objAdded?.EnableVisualAnalysisMode(analysisMode, true);
            }
        }

        if (undo.HasValue)
            doc.EndUndoRecord(undo.Value);

        doc.Views.Redraw();

        if (ViewModel.Warning.Length > 0)
        {
            RhinoApp.WriteLine(ViewModel.Warning);
        }
        if (ViewModel.Error.Length > 0)
        {
            RhinoApp.WriteLine(ViewModel.Error);
        }

        return Result.Success;
    }
}
