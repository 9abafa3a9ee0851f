using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.UI;
using System.Collections.Generic;

namespace Commands.Commands;
/// <summary>
/// Runs the edge continuity panel as one modeless dialog per open document. A second run for the
/// same document reuses the existing dialog.
/// </summary>
public class GlobalEdgeContinuityCommand : Rhino.Commands.Command
{
    // Cache a singleton instance of the dialog and its ViewModel per Rhino document.
    //
    // NOTE: Singleton pattern ensures only one instance per RhinoDoc, keyed by RuntimeSerialNumber.
    private static readonly Dictionary<uint, PerDocState> _stateByDocId =
        new Dictionary<uint, PerDocState>();
    private sealed class PerDocState
    {
        public GECDialog Dialog;
    }

    public GlobalEdgeContinuityCommand()
    {
    }

    public override string EnglishName => "GlobalEdgeContinuity";

    /// <summary>
    /// The state entry is keyed by the document's RuntimeSerialNumber. It lives only while that
    /// document's dialog is open.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        // Use document-specific key instead of creating new objects
        if (!_stateByDocId.TryGetValue(doc.RuntimeSerialNumber, out var state))
        {
            state = new PerDocState();
            _stateByDocId[doc.RuntimeSerialNumber] = state;
        }

        // If we already have a live dialog, just bring it to front (no new instances)
        if (state.Dialog != null)
        {
            // Restore dialog position before showing
            state.Dialog.RestorePosition();
            // Show is called again because the dialog may have been hidden (for example during
            // object picking). BringToFront alone would not make it visible.
            state.Dialog.Show(doc);
            state.Dialog.BringToFront();
            // Only resize when the window is actually too small
            if (state.Dialog.Height < 600) state.Dialog.Height = 600;
            return Result.Success;
        }

        // Otherwise create the dialog/view model once
        GECDialog dialog = new GECDialog(doc);
        state.Dialog = dialog;

        // Save position before closing
        dialog.Closing += (_, _) => dialog.SavePosition();

        // Clear the cached state when the modeless closes
        dialog.Closed += (_, _) =>
        {
            state.Dialog = null;
            _stateByDocId.Remove(doc.RuntimeSerialNumber);
        };

        // Verify ViewModel initialization
        GlobalEdgeContinuityViewModel vm = dialog.DataContext as GlobalEdgeContinuityViewModel;
        if (vm == null)
        {
            state.Dialog = null;
            _stateByDocId.Remove(doc.RuntimeSerialNumber);
            dialog.Close();
            return Result.Failure;
        }

        // Check if we should show dialog
        if (vm.Guids.Count == 0 && !vm.ShowDialogWithoutData)
        {
            state.Dialog = null;
            _stateByDocId.Remove(doc.RuntimeSerialNumber);
            dialog.Close();
            return Result.Cancel;
        }

        // Show the dialog (modeless) and restore position
        dialog.RestorePosition();
        dialog.Show(doc);
        if (dialog.Height < 600) dialog.Height = 600;

        return Result.Success;
    }
}
