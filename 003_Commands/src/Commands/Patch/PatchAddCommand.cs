/*
 * Commits the patch brep held by a shared PatchViewModel into the Rhino document as one undo step.
 * RunCommand acts only when ViewModel is set and belongs to the document being run. It prints any
 * pending warning and error, then either replaces the view model's input patch object in place or
 * adds the brep as a new object. History is attached with PatchCommand as its owner, the input
 * model as it stood before this commit is stored as user data on the result, and the view model is
 * then reset.
 */
using Commands.Commands.Patch;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;
using Rhino.UI;
using System;

namespace Commands.Commands.Patch
{
    /// <summary>
    /// The command itself is flagged not undoable; its document changes are grouped by the undo
    /// record that RunCommand opens itself.
    /// </summary>
    [CommandStyle(Rhino.Commands.Style.DoNotRepeat | Rhino.Commands.Style.NotUndoable | (Rhino.Commands.Style)32)]
    [System.Runtime.InteropServices.Guid("59330C95-FFD3-4FFA-A3EC-0E2AF325AA7F")]
    public class PatchAddCommand : Command
    {
        /// <summary>
        /// The constructor publishes itself through Instance, so other code can reach the command
        /// object that Rhino creates.
        /// </summary>
        public PatchAddCommand()
        {
            Instance = this;
        }

        ///<summary>Gets the only instance of the PatchAddCommand command.</summary>
        internal static PatchAddCommand Instance { get; private set; }

        public override string EnglishName => "PatchAdd";

        internal PatchViewModel ViewModel { get; set; }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // This class never assigns ViewModel. While it is null, or was built for another open
            // document (compared by runtime serial number), the command changes nothing and still
            // reports Success.
            if (ViewModel is null || ViewModel.Document.RuntimeSerialNumber != doc.RuntimeSerialNumber)
                return Result.Success;

            if (!string.IsNullOrEmpty(ViewModel.Warning))
            {
                RhinoApp.WriteLine(ViewModel.Warning);
            }
            if (!string.IsNullOrEmpty(ViewModel.Error))
            {
                RhinoApp.WriteLine(ViewModel.Error);
            }

            var brep = ViewModel.Patch;
            // A missing or invalid brep also counts as nothing to do, but only after the messages
            // above have been printed.
            if (brep is null || !brep.IsValid)
            {
                return Result.Success;
            }

            // Read before any document change, so the same analysis mode can be re-enabled on the
            // committed object at the end.
            var hasVisualAnalysisMode = ViewModel.VisualAnalysisMode(out VisualAnalysisMode visualAnalysisMode);

            // Duplicate the previous input model so that history can be restored.
            var previousInputModel = ViewModel.Model.Duplicate();

            // The id may be null; only a non-null id is closed by EndUndoRecord below, which
            // groups the show, replace or add, and attribute edits into one undo step.
            uint? id = doc.BeginUndoRecord(LOC.COMMANDNAME("Patch"));

            var guid = Guid.Empty;
            bool isRecording = Rhino.ApplicationSettings.HistorySettings.RecordingEnabled;
            if (ViewModel.InputPatch != null)
            {
                doc.Objects.Show(ViewModel.InputPatch, true);

                // Existing history on the input object forces a new record even when recording is
                // off, so an edited patch keeps its history link; the old record is deleted before
                // the replace.
                bool isNewHistoryRecord = isRecording;
                var patchRhinoObject = doc.Objects.Find(ViewModel.InputPatch.ObjectId);
                if (patchRhinoObject != null)
                {
                    if(patchRhinoObject.HasHistoryRecord())
                    {
                        isNewHistoryRecord = true;
                        patchRhinoObject.DeleteHistoryRecord();
                    }
                }

                // guid stays empty if Replace fails, which skips both the history step and the
                // user-data step below.
                if (doc.Objects.Replace(ViewModel.InputPatch, brep))
                {
                    guid = ViewModel.InputPatch.ObjectId;
                    ViewModel.InputPatch = null;
                } 
                
                if(isNewHistoryRecord && guid != Guid.Empty)
                {
                    var historyRecord = new HistoryRecord(PatchCommand.Instance, PatchCommand.Instance.HistoryRecordVersion);
                    ViewModel.RecordHistoryRecord(guid, historyRecord);
                    var rhinoObject = doc.Objects.Find(guid);

                    // Recording is switched on only around SetHistory, then restored to the saved
                    // setting, so the user's preference is left as it was found.
                    if(!isRecording) Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = true;
                    var result1 = rhinoObject.SetHistory(historyRecord);
                    Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = isRecording;

                    if (!result1)
                    {
                        RhinoApp.WriteLine("Failed to update history after editing.");
                    }
                }
            }
            else
            {
                // A new object gets history only when recording is already on; the setting is not
                // touched on this path.
                guid = doc.Objects.AddBrep(brep);
                if (isRecording)
                {
                    var historyRecord = new HistoryRecord(PatchCommand.Instance, PatchCommand.Instance.HistoryRecordVersion);
                    ViewModel.RecordHistoryRecord(guid, historyRecord);
                    var rhinoObject = doc.Objects.Find(guid);
                    rhinoObject.SetHistory(historyRecord);
                }
            }

            if(guid != Guid.Empty)
            {
                var rhinoObject = doc.Objects.Find(guid);
                if(rhinoObject != null)
                {
                    // Any existing PatchModel entry is removed first, so the copy taken before the
                    // undo record takes its place.
                    var userData = rhinoObject.Attributes.UserData.Find(typeof(PatchModel));
                    if (userData != null) rhinoObject.Attributes.UserData.Remove(userData);
                    rhinoObject.Attributes.UserData.Add(previousInputModel);

                    if (hasVisualAnalysisMode) rhinoObject.EnableVisualAnalysisMode(visualAnalysisMode, true);
                    rhinoObject.CommitChanges();
                }
            }

            if (id != null)
                doc.EndUndoRecord(id.Value);

            // Reset runs on every path that got past the early checks, even when the replace
            // failed.
            ViewModel.Reset();
            doc.Views.Redraw();
            return Result.Success;
        }

    }
}
