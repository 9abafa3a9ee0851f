/*
 * Builds a patch surface from constraint geometry, taking one of three paths chosen by Action. In
 * Default mode it checks the selection for an object carrying PatchModel user data to re-edit. It
 * then either runs a command-line option loop (scripted) or opens a modeless PatchDialog, which is
 * tracked per document in _openDialogs. Add mode commits the shared ViewModel's result, attaching
 * the model as user data and optionally a history record. Select mode lets the user pick
 * constraint objects into the shared Collection. ReplayHistory rebuilds a patch from a history
 * record whose object id is stored as four ints, decoded by FromIntArray.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.Runtime.Notifications;
using Rhino.UI;
using Rhino.UI.Controls;

#pragma warning disable CS1591

namespace Commands.Commands.Patch
{
  [CommandStyle(Style.ScriptRunner)]
  [Guid("727B7E14-A8A3-411E-8EEF-45D76F7D8108")]
  public class PatchCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Chooses which branch RunCommand takes: Default opens the editor, Add commits the ViewModel
    /// result, and Select runs constraint picking.
    /// </summary>
    internal enum CommandAction
    {
      Add,
      Select,
      Default
    }

    /// <summary>
    /// RunCommand never resets this value, so once it is set, every later run of the command takes
    /// that branch until something sets it again.
    /// </summary>
    internal CommandAction Action { get; set; } = CommandAction.Default;

    /// <summary>
    /// At most one dialog per document, keyed by RhinoDoc.RuntimeSerialNumber. An entry is added
    /// when an interactive dialog is created and removed in its Closing handler. The Lazy wrapper
    /// lets IsValueCreated tell whether the dialog object was actually built.
    /// </summary>
    private readonly Dictionary<uint, Lazy<PatchDialog>> _openDialogs= new();

    public PatchCommand()
    {
      // Instance always refers to the most recently constructed command object, so the static path
      // reaches that object's ViewModel and Collection.
      Instance = this;
    }

    internal static PatchCommand Instance { get; private set; }

    internal PatchViewModel ViewModel { get; set; }

    /// <summary>
    /// PerformSelect reads, edits and on cancel restores this set, so it must be assigned before a
    /// Select run.
    /// </summary>
    internal TrulyObservableOrderedSet<ObjRefContinuity> Collection { get; set; }

    /// <summary>
    /// Toggled by typing "test" at the scripted prompt. PerformAdd uses it for one export attempt
    /// and then clears it in a finally block.
    /// </summary>
    internal bool WriteTestCase { get; set; }

    /// <summary>
    /// Stamped into every HistoryRecord created here. ReplayHistory refuses any record whose
    /// version is lower than this value.
    /// </summary>
    internal int HistoryRecordVersion { get { return 28042025; } }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("Patch"); }
    }
    
    /// <summary>
    /// Default runs the editor below. Add and Select delegate to PerformAdd and PerformSelect. Any
    /// other value does nothing and returns Success.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (Action == CommandAction.Default)
      {
        // An interactive re-run while this document has a dialog entry only brings the existing
        // dialog forward. If the Lazy was never evaluated, nothing is shown, and the run still
        // returns Success without creating a second dialog.
        if (mode == RunMode.Interactive && _openDialogs.TryGetValue(doc.RuntimeSerialNumber, out var existingDlg))
        {
          if (existingDlg.IsValueCreated)
          {
            var dlg = existingDlg.Value;
            dlg.Visible = true;
            dlg.BringToFront();

            RhinoApp.WriteLine(Localization.LocalizeString("The Patch dialog is open.", 2873));
          }

          return Result.Success;
        }
        
        Result rc = Result.Success;
        // Starts from saved command settings. This model is replaced below if a selected patch
        // carries its own PatchModel.
        var model = new PatchModel();
        model.ReadFromSettings(doc, Settings);
        // Only selected surfaces and breps are inspected. The loop stops at the first one with
        // PatchModel user data, so any later selected patches are ignored.
        var enumsettings = new ObjectEnumeratorSettings { SelectedObjectsFilter = true, ObjectTypeFilter = ObjectType.Surface | ObjectType.Brep };
        var inputSrf = (ObjRef)null;
        var inputSrfInvalid = (ObjRef)null;
        foreach (var obj in doc.Objects.GetObjectList(enumsettings))
        {
          var patchModel = obj.Attributes.UserData.Find(typeof(PatchModel)) as PatchModel;
          if (patchModel != null)
          {
            // A stored patch stays editable only if it has at least one constraint, every
            // constraint object still exists, and every brep-edge reference still indexes a real
            // edge. For example, edge index 5 on a brep that now has 4 edges makes it invalid.
            var valid = patchModel.ConstraintObjectRefs.Count > 0;
            foreach (var objRefContinuity in patchModel.ConstraintObjectRefs)
            {
              var o = doc.Objects.Find(objRefContinuity.ObjRef.ObjectId);
              if (o == null)
              {
                valid = false;
                break;
              }

              if (objRefContinuity.Type == ObjectType.Curve && objRefContinuity.ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
              {
                if (o.Geometry is Brep brepGeom && (objRefContinuity.ObjRef.GeometryComponentIndex.Index < 0 || objRefContinuity.ObjRef.GeometryComponentIndex.Index >= brepGeom.Edges.Count))
                {
                  valid = false;
                  break;
                }
              }
            }

            // The optional input surface must also still exist in the document.
            if (valid && patchModel.InputSurface != null)
              valid &= doc.Objects.Find(patchModel.InputSurface.ObjectId) != null;

            if (!valid)
              RhinoApp.WriteLine(Localization.LocalizeString("Unable to edit Patch result because of modifications or missing input object(s). Please re-select the input (all other settings are preserved).", 3433));

            // Valid or not, the patch is deselected, hidden without an undo record, and edited
            // through the result of Duplicate rather than the stored user-data object.
            inputSrf = new ObjRef(obj);
            doc.Objects.Select(inputSrf, false);
            ShowHideInputPatch(doc, inputSrf, true);
            model = patchModel.Duplicate();
            // For an invalid patch, the object is passed as inputSrfInvalid, inputSrf stays null,
            // and the constraints are cleared. The interactive branch then makes the user pick
            // constraints again while the other model settings carry over.
            if (!valid)
            {
              inputSrfInvalid = inputSrf;
              inputSrf = null;
              model.ConstraintObjectRefs.Clear();
            }

            // This only matters in scripted runs, because an interactive run with an existing
            // entry already returned at the top.
            if (_openDialogs.TryGetValue(doc.RuntimeSerialNumber, out var dlgValue) && dlgValue.IsValueCreated)
              dlgValue.Value.Close();

            break;
          }
        }

        if (mode == RunMode.Scripted)
        {
          // Every helper is disposed when the loop returns. Returning is the only way out of the
          // loop: Enter commits, and Escape cancels.
          using (var vm = new PatchViewModel(model, doc, mode, inputSrf, inputSrfInvalid))
          using (new GButtonView(vm))
          using (var previewConduit = new PatchPreview(vm))
          {
            previewConduit.Enabled = true;
            vm.RecordHistory = ApplicationSettings.HistorySettings.RecordingEnabled;

            // Constraint picking comes first. Any non-Success result from it ends the command with
            // that result.
            rc = vm.AddConstraints(mode);
            if (rc != Result.Success)
              return rc;

            var view = new CommandLineView(vm);
            var gop = new GetOption();
            gop.SetCommandPrompt(Localization.LocalizeString("Patch options", 2875));
            gop.AcceptNothing(true);
            gop.AcceptString(true);
            while (true)
            {
              // With preview on, the result is built lazily and a continuity report is printed.
              // Each Int/G0/G1/G2 part appears only when its nullable has a value. For example, G0
              // true and G1 false with the others null gives "G0 : ✓" followed by "G1 : X".
              if (vm.Preview)
              {
                if (vm.Patch == null)
                  vm.Patch = vm.CreateResult();

                var internalDx = vm.G0Internal is { } ? "Int : " + (vm.G0Internal.Value ? "✓" : "X") + " " : string.Empty;
                var g0Dx = vm.G0 is { } ? "G0 : " + (vm.G0.Value ? "✓" : "X") + " " : string.Empty;
                var g1Dx = vm.G1 is { } ? "G1 : " + (vm.G1.Value ? "✓" : "X") + " " : string.Empty;
                var g2Dx = vm.G2 is { } ? "G2 : " + (vm.G2.Value ? "✓" : "X") : string.Empty;
                RhinoApp.WriteLine(internalDx + " " + g0Dx + " " + g1Dx + " " + g2Dx);

                doc.Views.Redraw();
              }

              // Lets pending application events run, so the redraw and messages above are
              // processed before the prompt blocks.
              RhinoApp.Wait();

              // The options are rebuilt on every pass so that they reflect any view-model change
              // made by the previous option.
              view.BuildCommandLine(gop);

              var rc2 = gop.Get();
              if (rc2 == GetResult.Option)
              {
                view.UpdateViewModel(gop);
              }
              else if (rc2 == GetResult.Cancel)
              {
                return Result.Cancel;
              }
              else if (rc2 == GetResult.Nothing)
              {
                // Enter commits the current result, and its Result becomes the command result.
                return vm.AddResult();
              }
              else if (rc2 == GetResult.String)
              {
                // The comparison ignores case, so "TEST" also toggles export. Any other typed
                // string is ignored and the loop continues.
                if (gop.StringResult().Equals("test", StringComparison.InvariantCultureIgnoreCase))
                {
                  WriteTestCase = !WriteTestCase;
                  RhinoApp.WriteLine("Writing test case is " + (WriteTestCase ? "ON" : "OFF"));
                }
              }

              doc.Views.Redraw();
            }
          }
        }
        else
        {
          // An app-wide "PatchDialogState" entry is used once and removed. Otherwise, the same key
          // from the command's own settings is used. If both are missing or empty, a null state is
          // passed to LoadDialogState.
          string stateJson = null;

          var key = "PatchDialogState";
          if (PersistentSettings.RhinoAppSettings.ContainsKey(key))
          {
            stateJson = PersistentSettings.RhinoAppSettings.GetString(key, null);

            PersistentSettings.RhinoAppSettings.Settings.Remove(key);
          }

          if (stateJson == null)
            stateJson = Settings.GetString("PatchDialogState", null);

          PatchDialogState state = null;
          if (!string.IsNullOrEmpty(stateJson))
          {
            state = JsonConvert.DeserializeObject<PatchDialogState>(stateJson);
          }

          Result vmRc = Result.Success;
          // History recording starts out mirroring the global Rhino setting. PerformSelect can
          // later turn it on, but never off.
          var vm = new PatchViewModel(model, doc, mode, inputSrf, inputSrfInvalid)
                   {
                     RecordHistory = ApplicationSettings.HistorySettings.RecordingEnabled,
                   };

          Lazy<PatchDialog> lazyDialog = null;

          // A new patch, or an invalid one with cleared constraints, needs constraints picked
          // first. The preview conduit and GButtonView made here are handed to the dialog. On
          // failure, the view model is reset, the preview is turned off, and nothing is registered
          // in _openDialogs.
          if (inputSrf == null)
          {
            var gbv = new GButtonView(vm);
            
            var previewConduit = new PatchPreview(vm) { Enabled = true };
            
            vmRc = vm.AddConstraints(mode);
            if (vmRc != Result.Success)
            {
              vm.Reset();
              previewConduit.Enabled = false;
              return vmRc;
            }
            
            lazyDialog = new Lazy<PatchDialog>(() => new PatchDialog(vm, previewConduit, gbv));
            // Add cannot meet a duplicate key here: an interactive run with an existing entry
            // returned earlier.
            _openDialogs.Add(doc.RuntimeSerialNumber, lazyDialog);
            // Reading Value builds the dialog at this point, which is why IsValueCreated is true
            // for every dialog registered on this path.
            lazyDialog.Value.LoadDialogState(state);
          }
          else
          {
            // Editing a still-valid patch skips picking, because its constraints come from the
            // stored model.
            lazyDialog = new Lazy<PatchDialog>(() => new PatchDialog(vm));
            _openDialogs.Add(doc.RuntimeSerialNumber, lazyDialog);
            lazyDialog.Value.LoadDialogState(state);
          }
          
          var dlg = lazyDialog.Value;
          

          // Without a saved position, the dialog is centered on the primary screen. For example,
          // bounds of 1920×1080 at the origin and a 400×600 dialog give a location of (760, 240).
          if (!dlg.RestorePosition())
          {
            var b = Eto.Forms.Screen.PrimaryScreen.Bounds;
            var s = dlg.Size;
            dlg.Location = new Eto.Drawing.Point((int)(b.MiddleX - s.Width / 2f), (int)(b.MiddleY - s.Height / 2f));
          }

          // The handler saves the position, unregisters the dialog under the view model's document
          // serial (the same key used for Add), and resets the view model. That frees the slot so
          // the next interactive run opens a fresh dialog.
          dlg.Closing += (sender, e) =>
                         {
                           dlg.SavePosition();
                           _openDialogs.Remove(vm.Document.RuntimeSerialNumber);

                           vm.Reset();
                         };

          // Show is modeless, so the command returns Success while the dialog stays open.
          // Committing goes through the Add action.
          dlg.Show(doc);
          rc = Result.Success;
        }

        return rc;
      }

      if (Action == CommandAction.Add)
        return PerformAdd(doc, mode);

      if (Action == CommandAction.Select)
        return PerformSelect(doc, mode);

      return Result.Success;
    }

    /// <summary>
    /// Splits the 16 bytes of Guid.ToByteArray into four Int32 values in machine byte order.
    /// FromIntArray performs the reverse, so a round trip on the same machine returns the same
    /// Guid.
    /// </summary>
    internal static int[] ToIntArray(Guid id)
    {
      var bytes = id.ToByteArray();
      var result = new int[4];
      for (var i = 0; i < 4; i++)
      {
        result[i] = BitConverter.ToInt32(bytes, i * 4);
      }

      return result;
    }

    /// <summary>
    /// Needs at least four ints. A shorter array throws IndexOutOfRangeException. Any ints after
    /// the fourth are ignored.
    /// </summary>
    internal static Guid FromIntArray(int[] ints)
    {
      var bytes = new byte[16];
      for (var i = 0; i < 4; i++)
      {
        Array.Copy(BitConverter.GetBytes(ints[i]), 0, bytes, 4 * i, 4);
      }

      return new Guid(bytes);
    }

    /// <summary>
    /// Replays only records at or above HistoryRecordVersion. Int slot 0 is decoded as the id of
    /// the patch object, whose PatchModel drives a scripted, non-preview view model. Any missing
    /// step (no ints, no object, no user data) returns false.
    /// </summary>
    protected override bool ReplayHistory(ReplayHistoryData replayData)
    {
      if (replayData.HistoryVersion < HistoryRecordVersion)
      {
        RhinoApp.WriteLine("History record version is not supported.");
        return false;
      }
      
      // get history
      var found = replayData.TryGetInts(0, out var records);
      var guid = Guid.Empty;
      if (found)
        guid = FromIntArray(records);

      RhinoObject modifiedObject = null;
      if (found)
      {
        modifiedObject = replayData.Document.Objects.Find(guid);
        found = modifiedObject != null;
      }

      PatchModel pData = null;
      if (found)
      {
        pData = modifiedObject.Attributes.UserData.Find(typeof(PatchModel)) as PatchModel;
        found = pData != null;
      }

      if (found)
      {
        // Replay works on the result of Duplicate, so the PatchModel attached to the object is not
        // handed to the view model.
        pData = pData.Duplicate();
        
        using (var vm = new PatchViewModel(pData, replayData.Document, RunMode.Scripted, null, null))
        {
          vm.Preview = false;
          found = vm.ReplayHistoryRecord(modifiedObject, replayData);
        }
      }

      return found;
    }

    /// <summary>
    /// Commits only when ViewModel exists and belongs to this document; otherwise it silently
    /// returns Success. A null or invalid result also returns Success, and that early return skips
    /// Reset and WriteToSettings.
    /// </summary>
    private Result PerformAdd(RhinoDoc doc, RunMode mode)
    {
      if (ViewModel == null || ViewModel.Document.RuntimeSerialNumber != doc.RuntimeSerialNumber)
        return Result.Success;

      if (!string.IsNullOrEmpty(ViewModel.Warning))
        RhinoApp.WriteLine(ViewModel.Warning);

      if (!string.IsNullOrEmpty(ViewModel.Error))
        RhinoApp.WriteLine(ViewModel.Error);

      var patch = ViewModel.Patch;
      // With preview on, Patch is already maintained by the view model, so it is only built here
      // when preview is off.
      if (patch == null && !ViewModel.Preview)
        patch = ViewModel.CreateResult();
      
      if (patch == null || !patch.IsValid)
        return Result.Success;
      
      if (ViewModel.DeleteInput == true)
        doc.Objects.Delete(ViewModel.InputSurface, true);

      // Finds the first visual analysis mode active on any brep or surface constraint, so that the
      // new result can show the same analysis.
      var vaMode = ViewModel.Constraints.Select(o => o.ObjRef.Object()).Where(obj => obj.InVisualAnalysisMode())
                                 .Where(obj => obj.Geometry is Brep || obj.Geometry is Surface).SelectMany(obj => obj.GetActiveVisualAnalysisModes())
                                 .FirstOrDefault();

      var id = Guid.Empty;
      // The global history flag is turned on if the view model asks for history, and the finally
      // block always restores its earlier value.
      var recordingEnabled = ApplicationSettings.HistorySettings.RecordingEnabled;
        try
      {
        ApplicationSettings.HistorySettings.RecordingEnabled |= ViewModel.RecordHistory;
          
        // Editing path: the hidden original patch is shown again before being replaced in place,
        // so the object keeps its id. If Replace fails, id stays Empty, and no history or user
        // data is written below.
        if (ViewModel.InputPatch != null)
        {
          ShowHideInputPatch(doc, ViewModel.InputPatch, false);
          var inputPatchObj = doc.Objects.Find(ViewModel.InputPatch.ObjectId);
          if (inputPatchObj != null && inputPatchObj.HasHistoryRecord())
          {
            // delete an existing history record
            ApplicationSettings.HistorySettings.RecordingEnabled = true;
            inputPatchObj.DeleteHistoryRecord();
          }
            
          if (doc.Objects.Replace(ViewModel.InputPatch, patch))
          {
            id = ViewModel.InputPatch.ObjectId;
            // Clearing InputPatch marks the original as consumed by the replacement.
            ViewModel.InputPatch = null;
          }

          if (ApplicationSettings.HistorySettings.RecordingEnabled && id != Guid.Empty)
          {
            var history = new HistoryRecord(this, HistoryRecordVersion);
            ViewModel.RecordHistoryRecord(id, history);
            if (!doc.Objects.Find(id).SetHistory(history))
              RhinoApp.WriteLine("Failed to update history after editing.");
          }
        }
        else
        {
          // New-patch path: the result is added as a new brep, and a history record is attached
          // when recording is on.
          id = doc.Objects.AddBrep(patch);
          if (ApplicationSettings.HistorySettings.RecordingEnabled)
          {
            var history = new HistoryRecord(this, HistoryRecordVersion);
            ViewModel.RecordHistoryRecord(id, history);
            doc.Objects.Find(id).SetHistory(history);
          }
        }

          // Only after a successful add or replace is this object shown and then hidden through
          // the document, without undo suppression, and the field is cleared.
          if (id != Guid.Empty && ViewModel.RestorePatchOnCancel != null)
          {
            ShowHideInputPatch(doc, ViewModel.RestorePatchOnCancel, false);
            doc.Objects.Hide(ViewModel.RestorePatchOnCancel, true);
            ViewModel.RestorePatchOnCancel = null;
          }

          // Any old PatchModel is replaced with a Duplicate of the current model, so a later Patch
          // run with this object selected finds it at the user-data lookup in RunCommand and can
          // re-edit it.
          if (id != Guid.Empty)
        {
          var obj = doc.Objects.Find(id);
          if (obj != null)
          {
            var ud = obj.Attributes.UserData.Find(typeof(PatchModel));
            if (ud != null)
              obj.Attributes.UserData.Remove(ud);
            
            obj.Attributes.UserData.Add(ViewModel.Model.Duplicate());
                  
            if (vaMode != null)
              obj.EnableVisualAnalysisMode(vaMode, true);

            obj.CommitChanges();
          }
        }
        
        // One-shot test-case export. It asks for a save path defaulting to testcase.3dm next to
        // the document file, or on the desktop for an unsaved document, whose path fails
        // File.Exists. It then writes a headless document holding copies of the inputs and the
        // result.
        if (WriteTestCase && id != Guid.Empty)
        {
          try
          {
            var obj = doc.Objects.Find(id);
            if (obj != null)
            {
              var path = doc.Path;
              if (!File.Exists(path))
                path = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
              else
                path = Path.GetDirectoryName(path);

              var filename = "testcase.3dm";
              path = Path.Combine(path, filename);

              path = RhinoGet.GetFileName(GetFileNameMode.Save, path, "Save test case", RhinoEtoApp.MainWindow);
              if (!string.IsNullOrEmpty(path))
              {
                var doc2 = RhinoDoc.CreateHeadless(null);
                // The headless document copies tolerances and units, so the saved case reproduces
                // the same fitting conditions.
                doc2.ModelAbsoluteTolerance = doc.ModelAbsoluteTolerance;
                doc2.ModelAngleToleranceRadians = doc.ModelAngleToleranceRadians;
                doc2.ModelUnits = doc.ModelUnits;
                doc2.ModelRelativeTolerance = doc.ModelRelativeTolerance;
                var pd = obj.Attributes.UserData.Find(typeof(PatchModel)) as PatchModel;
                if (pd != null)
                {
                  pd = pd.Duplicate();
                  // Ids are de-duplicated, so an object referenced by several constraints (for
                  // example, two edges of one brep) is copied once, and all those constraints map
                  // to the same new id.
                  var constraintIds = new HashSet<Guid>();
                  foreach (var o in pd.ConstraintObjectRefs)
                  {
                    constraintIds.Add(o.ObjRef.ObjectId);
                  }

                  var constraintIdMap = new Dictionary<Guid, Guid>();
                  foreach (var constraintId in constraintIds)
                  {
                    var geom = doc.Objects.Find(constraintId);
                    if (geom != null)
                    {
                      var newId = doc2.Objects.Add(geom.Geometry.Duplicate(), new ObjectAttributes());
                      constraintIdMap[constraintId] = newId;
                    }
                  }

                  // create a new constraints set
                  var newConstraints = new TrulyObservableOrderedSet<ObjRefContinuity>();
                  foreach (var c in pd.ConstraintObjectRefs)
                  {
                    var newId = constraintIdMap[c.ObjRef.ObjectId];
                    var newObj = ObjRefContinuity.Item(new ObjRef(doc, newId, c.ObjRef.GeometryComponentIndex), c.Type, c.Continuity);
                    newConstraints.Add(newObj);
                  }

                  // The copied model now lists references to the new object ids instead of the
                  // source document ids.
                  pd.ConstraintObjectRefs.Clear();
                  pd.ConstraintObjectRefs.AddRange(newConstraints);

                  if (pd.InputSurface != null)
                  {
                    var inputSurface = doc.Objects.Find(pd.InputSurface.ObjectId);
                    if (inputSurface != null)
                    {
                      var newId = doc2.Objects.Add(inputSurface.Geometry.Duplicate(), new ObjectAttributes());
                      pd.InputSurface = new ObjRef(doc, newId);
                    }
                  }

                  var newAttr = new ObjectAttributes();
                  newAttr.UserData.Add(pd);
                  doc2.Objects.Add((obj.Geometry as Brep).Duplicate(), newAttr);
                }

                // User data is written so the PatchModel travels with the result. Render meshes
                // are left out.
                var options = new FileWriteOptions();
                options.WriteUserData = true;
                options.IncludeRenderMeshes = false;
                doc2.WriteFile(path, options);
              }
            }
          }
          finally
          {
            // Cleared even when the export throws or the save prompt is cancelled, so the next Add
            // does not export again.
            WriteTestCase = false;
          }
        }
      }
      finally
      {
        ApplicationSettings.HistorySettings.RecordingEnabled = recordingEnabled;
      }
      // Saves the settings that the next new Patch run reads through ReadFromSettings, then resets
      // the shared view model.
      ViewModel.Model.WriteToSettings(doc, Settings);
      ViewModel.Reset();

      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Hides or shows an object with undo recording switched off, and always restores the previous
    /// undo state in the finally block. Returns false for a null document or reference; otherwise
    /// it returns the result of Hide or Show, which ignore layer state.
    /// </summary>
    internal static bool ShowHideInputPatch(RhinoDoc doc, ObjRef patch, bool hide)
    {
      if (patch == null || doc == null)
        return false;

      var undoEnabled = doc.UndoRecordingEnabled;
      doc.UndoRecordingEnabled = false;
      try
      {
        return hide ? doc.Objects.Hide(patch, true) : doc.Objects.Show(patch, true);
      }
      finally
      {
        doc.UndoRecordingEnabled = undoEnabled;
      }
    }

    /// <summary>
    /// Lets the user add or remove constraints in Collection. A snapshot taken first allows Escape
    /// to revert. Enter keeps the changes. Returns Failure when no ViewModel is set.
    /// </summary>
    private Result PerformSelect(RhinoDoc doc, RunMode mode)
    {
      if (ViewModel == null)
        return Result.Failure;
      
      var original = Collection.ToList();

      foreach (var o in doc.Objects.GetSelectedObjects(false, false))
      {
        // Keeps selected points, curves, point sets and meshes, and deselects everything else so
        // that only pickable types can be preselected.
        if ((o.ObjectType & (ObjectType.Point | ObjectType.Curve | ObjectType.PointSet | ObjectType.Mesh)) == 0)
          o.Select(false, true);
      }

      // Current constraints are highlighted: brep edges as sub-objects, and ComponentIndex.Unset
      // as the whole object.
      foreach (var c in Collection)
      {
        if (c.ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
          c.ObjRef.Object()?.SelectSubObject(c.ObjRef.GeometryComponentIndex, true, true);
        else
          c.ObjRef.Object()?.Select(true, true);
      }

      doc.Views.Redraw();

      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select edges, curves, meshes, pointclouds and points", 2865));
      go.ReferenceObjectSelect = false;
      go.GeometryFilter = ObjectType.Point | ObjectType.Curve | ObjectType.PointSet | ObjectType.Mesh;
      // Preselection counts only for the first GetMultiple call and is switched off after it.
      // DeselectAllBeforePostSelect off and AlreadySelectedObjectSelect on keep the highlights, so
      // a highlighted constraint can be clicked again and removed.
      go.EnablePreSelect(true, true);
      go.AcceptNothing(true);
      if (mode == RunMode.Scripted)
        go.AcceptNumber(true, true);
      go.DeselectAllBeforePostSelect = false;
      go.AlreadySelectedObjectSelect = true;

      var rc = Result.Success;
      using (var mouseCallback = new MyMouseCallback())
      {
        while (true)
        {
          // The mouse state is cleared before each prompt, so only a click made during this
          // GetMultiple decides between adding and removing.
          mouseCallback.Reset();
          go.ClearCommandOptions();
          if (mode == RunMode.Scripted)
            go.AddOptionEnumList(Localization.LocalizeString("Continuity", 2877), PatchViewModel.NextContinuity);

          var result = go.GetMultiple(1, -1);

          // Manually disable preselection after the first pick
          go.EnablePreSelect(false, true);

          if (result == GetResult.Option)
          {
            PatchViewModel.NextContinuity = go.GetSelectedEnumValue<PatchContinuity>();
            continue;
          }

          if (result == GetResult.Number)
          {
            // The typed number is truncated toward zero. For example, -1 gives Internal, 0 gives
            // G0, 1 gives G1, and 2.7 becomes 2 and gives G2, while -0.5 becomes 0 and gives G0.
            var number = (int)go.Number();
            if (number < 0)
              PatchViewModel.NextContinuity = PatchContinuity.Internal;
            else if (number == 0)
              PatchViewModel.NextContinuity = PatchContinuity.G0;
            else if (number == 1)
              PatchViewModel.NextContinuity = PatchContinuity.G1;
            else if (number >= 2)
              PatchViewModel.NextContinuity = PatchContinuity.G2;

            continue;
          }

          if (result == GetResult.Cancel)
          {
            // revert
            if (!Collection.SequenceEqual(original))
            {
              Collection.Clear();
              Collection.AddRange(original);
            }

            rc = Result.Cancel;
            break;
          }

          if (result == GetResult.Nothing)
            break;

          if (result == GetResult.Object)
          {
            if (go.ObjectCount >= 1)
            {
              var count = go.ObjectCount;
              // A pick adds objects unless the mouse was pressed with the platform selection
              // modifier down, which removes them instead. A selection made without a mouse press
              // during this prompt always adds.
              var add = !(mouseCallback.WasMouseDown && mouseCallback.CtrlWasDownOnMouseDown);
              try
              {
                // Notifications are batched for the whole pick and resumed in the finally block
                // even if an item throws, followed by a redraw.
                Collection.SuspendNotifications();
                for (var i = 0; i < count; i++)
                {
                  var oRef = go.Object(i);
                  var obj = oRef.Object();
                  if (obj == null)
                    continue;

                  // An object already present among ViewModel.AllConstraints is skipped, so
                  // picking it twice does not duplicate it.
                  if (add && ViewModel.AllConstraints.Any(c => ObjRefComparer.Default.Equals(c.ObjRef, oRef)))
                    continue;
                  
                  if (add)
                  {
                    // Points and point clouds are added with no continuity argument. Meshes get
                    // Internal only when NextContinuity is Internal and G0 otherwise.
                    if (obj is PointObject)
                    {
                      Collection.Add(ObjRefContinuity.Point(oRef));
                    }
                    else if (obj is MeshObject)
                    {
                      if (PatchViewModel.NextContinuity != PatchContinuity.Internal)
                        Collection.Add(ObjRefContinuity.Mesh(oRef, PatchContinuity.G0));
                      else
                        Collection.Add(ObjRefContinuity.Mesh(oRef, PatchContinuity.Internal));
                    }
                    else if (obj is PointCloudObject)
                    {
                      Collection.Add(ObjRefContinuity.PointCloud(oRef));
                    }
                    else
                    {
                      var crv = oRef.Curve();
                      if (crv != null)
                      {
                        // A brep edge cannot take Internal, so NextContinuity itself switches to
                        // G1. Because that value is static, the switch carries over: after picking
                        // an edge, later curves are also added as G1.
                        if (PatchViewModel.NextContinuity == PatchContinuity.Internal)
                        {
                          if (oRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
                          {
                            PatchViewModel.NextContinuity = PatchContinuity.G1;
                          }
                        }

                        Collection.Add(ObjRefContinuity.Curve(oRef, PatchViewModel.NextContinuity));
                      }
                    }
                  }
                  else
                  {
                    // deselect
                    var o = oRef.Object();
                    // Removal reverses the highlight (whole object or sub-object) and deletes the
                    // first Collection entry that ObjRefComparer matches.
                    if (oRef.GeometryComponentIndex == ComponentIndex.Unset)
                      o.Select(false, true);
                    else
                      o.SelectSubObject(oRef.GeometryComponentIndex, false, true);

                    var r = Collection.FirstOrDefault(item => ObjRefComparer.Default.Equals(item.ObjRef, oRef));
                    if (r != null)
                      Collection.Remove(r);
                  }
                }
              }
              finally
              {
                Collection.ResumeNotifications();
                ViewModel?.Document?.Views.Redraw();
              }
            }

            continue;
          }
        }

        // RecordHistory can only be switched on here, never off.
        if (ViewModel != null)
          ViewModel.RecordHistory |= ApplicationSettings.HistorySettings.RecordingEnabled;

        return rc;
      }
    }

    /// <summary>
    /// Enabled for the lifetime of the using block in PerformSelect. It records whether a mouse
    /// press happened and whether the selection modifier was held at that moment; Reset clears both
    /// before each prompt.
    /// </summary>
    private class MyMouseCallback : MouseCallback, IDisposable
    {
      internal bool CtrlWasDownOnMouseDown;

      internal bool WasMouseDown;

      public MyMouseCallback()
      {
        Enabled = true;
      }

      public void Dispose()
      {
        Enabled = false;
      }

      protected override void OnMouseDown(MouseCallbackEventArgs e)
      {
        CtrlWasDownOnMouseDown = IsSelectionModifierDown();
        WasMouseDown = true;
        base.OnMouseDown(e);
      }

      protected override void OnMouseDoubleClick(MouseCallbackEventArgs e)
      {
        // While the modifier is held, a double-click is cancelled.
        if (CtrlWasDownOnMouseDown)
          e.Cancel = true;

        base.OnMouseDoubleClick(e);
      }

      internal void Reset()
      {
        WasMouseDown = false;
        CtrlWasDownOnMouseDown = false;
      }

      /// <summary>
      /// The modifier is the Application key on Mac and Control on Windows. On any other platform
      /// this returns false, so clicking never removes constraints there.
      /// </summary>
      private bool IsSelectionModifierDown()
      {
        if (Eto.EtoEnvironment.Platform.IsMac)
        {
          return (Keyboard.Modifiers & Keys.Application) != 0;
        }

        if (Eto.EtoEnvironment.Platform.IsWindows)
        {
          return (Keyboard.Modifiers & Keys.Control) != 0;
        }

        return false;
      }
    }
  }
}
