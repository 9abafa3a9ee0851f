/*
 * Runs an array-along-curve command in Rhino. The interactive run shows a semi-modal dialog, and a
 * scripted run loops through nested command-line option menus instead. Both runs first try to
 * enter edit mode from the selection; otherwise they pick source objects or a block and then a
 * path, and both commit through CommitWithHistory. Each target curve gets its own history record,
 * laid out the way WriteHistory and ReadHistory agree on, and ReplayHistory rebuilds or updates
 * the copies when an input changes. After an edit, RefreshDependentBetweens and RebuildBetween
 * relayout the Between Two arrays on the same curve. Static fields keep the last-used source
 * settings and a single double-click watcher for the session.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

/// <summary>
/// Replaces the legacy _ArrayCrv, bringing UI and UX improvements to the
/// original command
/// </summary>
namespace Commands.Commands.ArrayCurveAdvanced
{
  /// <summary>
  /// The constructor publishes the command through Instance. Per-run state lives in m_view_model,
  /// which each run path replaces before it uses any helper.
  /// </summary>
  [Guid("C10F99FE-CCFF-4370-8542-AB37D872CE63")]
  public class ArrayCurveAdvancedCommand : Command
  {
    // True when the user picked the LegacyMode option. The legacy command is
    // launched on Idle after the command frame has unwound (a nested RunScript
    // mid-command would hit InCommand re-entrancy).
    private bool m_run_legacy;

    // Records written at a different history version are not replayed.
    private readonly int m_history_version = 20250919;

    /// <summary>
    /// Instance returns the most recently constructed command object, so static code can reach it.
    /// </summary>
    public ArrayCurveAdvancedCommand()
    {
      Instance = this;
    }

    /// <summary>
    /// Gets the only instance of the ArrayCurveAdvanced command.
    /// </summary>
    public static ArrayCurveAdvancedCommand Instance { get; private set; }

    public override string EnglishName => LOC.COMMANDNAME("ArrayCrv");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      HistoryReplayOnObjectAttributeChange = true;

      // RunMode.Scripted runs the command line option prompt; interactive
      // runs show the dialog.
      Result result = mode == RunMode.Scripted ? ArrayCurveCmd(doc) : ArrayCurveInteractive(doc);

      // The user asked for the legacy command. Launch _ArrayCrvOld once this
      // frame is unwound.
      if (m_run_legacy)
      {
        // The flag is cleared first so the next run starts fresh. Removing the handler before
        // adding it keeps a single subscription even if LegacyMode is chosen twice before Idle
        // fires.
        m_run_legacy = false;
        RhinoApp.Idle -= RunLegacyOnIdle;
        RhinoApp.Idle += RunLegacyOnIdle;
        // Returning Cancel skips SaveSessionSettings and the watcher setup below, so choosing
        // LegacyMode never overwrites the remembered source mode.
        return Result.Cancel;
      }

      // Remember the last successful settings for the next run in this session.
      SaveSessionSettings(result);

      // Attach the double-click edit watcher after the first successful run.
      if (result == Result.Success)
        EnsureDoubleClickWatcher();
      return result;
    }

    /// <summary>
    /// The dialog's view model becomes m_view_model, so PickArrayObjectsAndCurve,
    /// PromptForBlockIndex and CommitWithHistory all work on the same state the dialog edits.
    /// Objects and a path are picked on the command line before the dialog opens, unless edit mode
    /// takes the array from the selection.
    /// </summary>
    private Result ArrayCurveInteractive(RhinoDoc doc)
    {
      var dlg = new ArrayCurveAdvancedCommandDialog(doc);
      m_view_model = dlg.ViewModel;
      // Hot-start recall: source radios and block name survive across closes.
      RecallSessionSettings(doc);

      // existing_ids holds the objects of the array being edited. This method deletes them only on
      // a successful commit, so a cancelled dialog can pass them back to ShowObjectsById.
      bool edit_mode = m_view_model.TryEnterEditModeFromSelection(out var picked_curve_id, out var existing_ids, out var deleted_from_selection);
      if (!edit_mode)
      {
        // PickArrayObjectsAndCurve also returns Cancel when LegacyMode was chosen, so that choice
        // ends the run here and RunCommand then sees m_run_legacy. A deletion reported while
        // reading the selection ends the run without any prompt.
        if (deleted_from_selection || PickArrayObjectsAndCurve(doc) == Result.Cancel)
        {
          // Grips and the preview conduit are torn down on every early exit, so no preview stays
          // drawn after the command ends.
          m_view_model.ClearGrips();
          m_view_model.Conduit.Enabled = false;
          doc.Views.Redraw();
          return Result.Cancel;
        }
      }

      // Span range is authored in document units; sync it now that the view model exists.
      dlg.SyncSpanLengthSliderRange();

      // Ensure nothing lingers in the command prompt
      RhinoApp.SetCommandPrompt(string.Empty);

      // ShowSemiModal returns only when the dialog closes, with its commit or cancel result.
      var result = dlg.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      // An empty commit counts as a cancel.
      if (result == Result.Success && m_view_model.GripTransforms.Count == 0)
        result = Result.Cancel;

      // On any non-success result nothing is deleted or added; in edit mode the prior copies go to
      // ShowObjectsById.
      if (result != Result.Success)
      {
        if (edit_mode && existing_ids.Count > 0)
        {
          m_view_model.ShowObjectsById(existing_ids);
        }
        return result;
      }

      // The old copies are deleted before the commit so the new layout replaces them.
      // RefreshDependentBetweens scans the document by curve id, so deleting first also keeps the
      // old copies from counting as a separate array there.
      if (edit_mode && existing_ids.Count > 0)
      {
        m_view_model.DeleteObjectsById(existing_ids);
      }

      // Run the command using the current settings
      result = CommitWithHistory(doc, m_view_model);
      // EditEntryParameters are the parameters as edit mode began. Pairing them with the new
      // Parameters lets RebuildBetween carry alignment changes over into the dependent arrays.
      if (result == Result.Success && edit_mode)
      {
        var after = m_view_model.Parameters;
        // Between Two recomputes itself from its endpoints; no cascade needed.
        if (after?.OrientationMode != ArrayCurveOrientationMode.BetweenExisting)
          RefreshDependentBetweens(doc, m_view_model.CurveId, m_view_model.EditEntryParameters, after);
      }
      return result;
    }

    // Command line path: Start / End / UseObjSize / Sizes and the other
    // _ArrayCrv options are classical Get() options, and each sub-menu loops
    // until Enter or Escape.
    private Result ArrayCurveCmd(RhinoDoc doc)
    {
      // Gives the total arc length of the target curve. It returns 0 when there is no curve or the
      // length is invalid or negative, so callers can use the result as an option upper bound
      // without further checks.
      double GetCurveTotalLength()
      {
        if (m_view_model.TargetCurve == null)
          return 0;

        double length = m_view_model.TargetCurve.GetLength();
        if (!RhinoMath.IsValidDouble(length))
          return 0;
        if (length < 0.0)
          return 0;

        return length;
      }

      // Converts a curve parameter to the arc length from the domain start. The parameter is
      // clamped into the domain first. For example, on a domain of 0 to 4, t = 6 gives the length
      // of the whole curve and t = -1 gives 0.
      double LengthFromT(double t)
      {
        if (m_view_model.TargetCurve == null)
          return 0;

        var dom = m_view_model.TargetCurve.Domain;
        var clamped = t;
        if (clamped < dom.Min)
          clamped = dom.Min;
        if (clamped > dom.Max)
          clamped = dom.Max;

        var length = m_view_model.TargetCurve.GetLength(new Interval(dom.Min, clamped));
        if (!RhinoMath.IsValidDouble(length))
          return 0;
        if (length < 0.0)
          return 0;

        return length;
      }

      // Inverse of LengthFromT: a length typed into the Start or End option becomes a curve
      // parameter. Invalid or negative lengths count as 0, and lengths past the total are cut to
      // the total, so on a 10-unit curve an input of 15 maps to the domain end.
      double TFromLength(double length)
      {
        if (m_view_model.TargetCurve == null)
          return 0;

        var dom = m_view_model.TargetCurve.Domain;
        var total = GetCurveTotalLength();

        var clamped_length = length;
        if (!RhinoMath.IsValidDouble(clamped_length))
          clamped_length = 0;
        if (clamped_length < 0.0)
          clamped_length = 0;
        if (total > 0.0 && clamped_length > total)
          clamped_length = total;

        // If LengthParameter fails, the nearest domain end is used: a zero length maps to Min and
        // any longer length maps to Max.
        if (!m_view_model.TargetCurve.LengthParameter(clamped_length, out var t) || !RhinoMath.IsValidDouble(t))
        {
          if (clamped_length <= 0.0)
            return dom.Min;
          return dom.Max;
        }

        // The solved parameter is clamped again, so StartLocation and EndLocation never leave the
        // domain.
        if (t < dom.Min)
          t = dom.Min;
        if (t > dom.Max)
          t = dom.Max;

        return t;
      }

      // The scripted run builds its own view model with no dialog. Every option handler below
      // writes straight into it and then calls OnParametersChanged to refresh the preview.
      m_view_model = new ArrayCurveAdvancedViewModel(doc);
      // Scripted path has no dialog, so recall the session's selection mode and block.
      RecallSessionSettings(doc);
      // The scripted path always starts with object-size spacing.
      if (!m_view_model.UseObjectSize)
        m_view_model.UseObjectSize = true;

      bool edit_mode = m_view_model.TryEnterEditModeFromSelection(
        out var picked_curve_id, out var existing_ids, out var deleted_from_selection);

      if (!edit_mode)
      {
        // A deletion detected while reading the selection aborts the run before any prompt.
        if (deleted_from_selection)
        {
          m_view_model.ClearGrips();
          m_view_model.Conduit.Enabled = false;
          return Result.Cancel;
        }

        if (PickArrayObjectsAndCurve(doc) == Result.Cancel)
        {
          m_view_model.ClearGrips();
          m_view_model.Conduit.Enabled = false;
          return Result.Cancel;
        }

        // The options below are shown against a path curve. A pick that leaves no TargetCurve,
        // such as pressing Enter at the path prompt, ends the run here.
        if (m_view_model.TargetCurve == null)
        {
          m_view_model.ClearGrips();
          m_view_model.Conduit.Enabled = false;
          return Result.Cancel;
        }
      }
      else if (m_view_model.TargetCurve == null)
      {
        // In edit mode, if the curve cannot be resolved, the prior copies are handed back before
        // the run cancels.
        if (existing_ids.Count > 0)
        {
          m_view_model.ShowObjectsById(existing_ids);
        }

        m_view_model.ClearGrips();
        m_view_model.Conduit.Enabled = false;
        return Result.Cancel;
      }

      // Show the live preview while the options are edited.
      m_view_model.Conduit.Enabled = true;

      // Main option prompt. AcceptNothing makes Enter return Nothing, which together with Escape
      // is the only way out of the loop below.
      var opt = new GetOption();
      opt.SetCommandPrompt(Localization.LocalizeString("Select Options:", 254));
      opt.AcceptNothing(true);
      opt.AcceptString(true);
      opt.AcceptCustomMessage(true);
      opt.AcceptEnterWhenDone(true);

      var total_length_for_ui = GetCurveTotalLength();

      OptionDouble start_option = null;
      OptionDouble end_option = null;
      // The count option is created once, outside the loop, and is passed by ref on every pass.
      // Its range is 0 to 1000000, and a negative view model count starts it at 0.
      var m_object_count_option = new OptionInteger(Math.Max(0, (int)m_view_model.ObjectCount), 0, 1000000);

      // Each pass rebuilds the whole option list, so the toggles and numbers shown reflect the
      // view model after the last change.
      while (true)
      {
        // ClearCommandOptions so the option list is rebuilt from the current state.
        opt.ClearCommandOptions();
        var idxSelObjs = opt.AddOption(Localization.LocalizeString("SelObjs", 256));
        var idxSelCrv = opt.AddOption(Localization.LocalizeString("SelCrv", 255));
        var idxCrvOptions = opt.AddOption(Localization.LocalizeString("CrvOptions", 2031));
        var idxSelBlock = opt.AddOption(Localization.LocalizeString("SelBlock", 258));
        var idxCount = opt.AddOptionInteger(Localization.LocalizeString("Count", 2654), ref m_object_count_option);
        var idxSpacing = opt.AddOption(Localization.LocalizeString("Spacing", 259));
        var idxOffset = opt.AddOption(Localization.LocalizeString("Offset", 260));
        var idxOrientation = opt.AddOption(Localization.LocalizeString("Orientation", 261));
        // Start and End are shown either as percentages (0 to 100, two decimals) or as arc lengths
        // from the curve start, in document units at the document's display precision. For
        // example, on a 50-unit curve with StartLocation at the parameter halfway along its
        // length, Start shows 25.
        bool span_percent = m_view_model.UseSpanPercent;
        var span_max = span_percent ? 100.0 : GetCurveTotalLength();
        var span_start = span_percent ? m_view_model.StartPercent : LengthFromT(m_view_model.StartLocation);
        var span_end = span_percent ? m_view_model.EndPercent : LengthFromT(m_view_model.EndLocation);
        var span_precision = span_percent ? 2 : doc.ModelDistanceDisplayPrecision;
        // The option bounds keep typed values inside 0 to span_max. TFromLength clamps again when
        // a length is turned into a parameter.
        start_option = new OptionDouble(Math.Round(span_start, span_precision), 0.0, span_max);
        end_option = new OptionDouble(Math.Round(span_end, span_precision), 0.0, span_max);
        var idxStart = opt.AddOptionDouble(Localization.LocalizeString("Start", 262), ref start_option);
        var idxEnd = opt.AddOptionDouble(Localization.LocalizeString("End", 263), ref end_option);
        var useObjectSizeToggle = new OptionToggle(m_view_model.UseObjectSize, Localization.LocalizeString("Off", 264), Localization.LocalizeString("On", 265));
        var idxUseObjectSize = opt.AddOptionToggle(Localization.LocalizeString("UseObjSize", 266), ref useObjectSizeToggle);
        var idxSizes = opt.AddOption(Localization.LocalizeString("Sizes", 267));
        // The rotation, pitch and roll options are recreated on every pass from the view model's
        // degree values, with no bounds.
        var rotation_option = new OptionDouble(m_view_model.RotationDegrees);
        var pitch_option = new OptionDouble(m_view_model.PitchDegrees);
        var roll_option = new OptionDouble(m_view_model.RollDegrees);
        var idxRotation = opt.AddOptionDouble(Localization.LocalizeString("Rot", 1553), ref rotation_option);
        var idxPitch = opt.AddOptionDouble(Localization.LocalizeString("Pitch", 1554), ref pitch_option);
        var idxRoll = opt.AddOptionDouble(Localization.LocalizeString("Roll", 1771), ref roll_option);

        var res = opt.Get();
        if (res == GetResult.Cancel)
        {
          // Escape in edit mode hands the prior copies back and ends the run without committing.
          if (edit_mode && existing_ids.Count > 0)
          {
            m_view_model.ShowObjectsById(existing_ids);
          }
          m_view_model.ClearGrips();
          m_view_model.Conduit.Enabled = false;
          doc.Views.Redraw();
          return Result.Cancel;
        }
        if (res == GetResult.Option)
        {
          var index = opt.OptionIndex();
          // Picking a new curve is offered only outside edit mode; in edit mode this option has no
          // effect.
          if (index == idxSelCrv)
          {
            if (!edit_mode)
            {
              m_view_model.PickCurve();
              if (m_view_model.TargetCurve != null)
              {
                // Refresh UI state if needed, though target curve update might suffice
                GetCurveTotalLength();
                m_view_model.OnParametersChanged();
                doc.Views.Redraw();
              }
            }
          }
          else if (index == idxSelObjs)
          {
            // Choosing SelObjs switches the source to selected objects (mode 0), even if the pick
            // below is cancelled.
            m_view_model.ModeSelectedIndex = 0;
            var getObject = new GetObject();
            getObject.SetCommandPrompt(Localization.LocalizeString("Select objects", 1772));
            getObject.SubObjectSelect = false;
            getObject.GroupSelect = true;
            getObject.DeselectAllBeforePostSelect = false;
            getObject.AcceptNothing(true);
            // GetMultiple(1, 0) asks for at least one object and lets the user keep adding objects
            // until Enter.
            getObject.GetMultiple(1, 0);

            if (getObject.CommandResult() == Result.Success && getObject.ObjectCount > 0)
            {
              var objRefs = getObject.Objects();
              var list = new List<RhinoObject>(objRefs.Length);
              for (int i = 0; i < objRefs.Length; i++)
              {
                var ro = objRefs[i].Object();
                if (ro != null)
                  list.Add(ro);
              }
              if (list.Count > 0)
              {
                // The new objects replace the old source set only when at least one of them
                // resolved. Preserved attributes from the earlier source are cleared at the same
                // time.
                m_view_model.SelectedRhinoObjects = list.ToArray();
                m_view_model.ClearPreservedAttributes();
                doc.Objects.UnselectAll();
                doc.Views.Redraw();
              }
            }
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxSelBlock)
          {
            // With no block definitions in the document, the block prompt is skipped and the
            // source mode stays as it was.
            if (doc.InstanceDefinitions == null || doc.InstanceDefinitions.Count == 0)
            {
              RhinoApp.WriteLine(Localization.LocalizeString("No block definitions in the document.", 1773));
            }
            else
            {
              // Mode 1 and the block index are set only when PromptForBlockIndex finds the block
              // in the view model's BlockList.
              var blockIndex = PromptForBlockIndex(doc, out var blockResult);
              if (blockIndex >= 0)
              {
                m_view_model.ModeSelectedIndex = 1;
                m_view_model.BlockSelectedIndex = blockIndex;
                m_view_model.OnParametersChanged();
                doc.Views.Redraw();
              }
            }
          }
          else if (index == idxCount)
          {
            // A negative count is raised to 0 before it reaches the view model.
            var countVal = m_object_count_option.CurrentValue;
            if (countVal < 0)
              countVal = 0;
            m_view_model.ObjectCount = countVal;
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxStart)
          {
            // In percent mode the value is stored as typed. In length mode it is turned into a
            // curve parameter through TFromLength.
            if (m_view_model.UseSpanPercent)
            {
              m_view_model.StartPercent = start_option.CurrentValue;
            }
            else
            {
              m_view_model.StartLocation = TFromLength(start_option.CurrentValue);
            }
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxEnd)
          {
            if (m_view_model.UseSpanPercent)
            {
              m_view_model.EndPercent = end_option.CurrentValue;
            }
            else
            {
              m_view_model.EndLocation = TFromLength(end_option.CurrentValue);
            }
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxUseObjectSize)
          {
            m_view_model.UseObjectSize = useObjectSizeToggle.CurrentValue;
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxSizes)
          {
            // Sizes sub-menu loop. Each pass rebuilds the prompt, so switching SizeMode swaps
            // between the single Start, Mid and End set and the nine per-axis options. Enter or
            // Escape returns to the main prompt.
            while (true)
            {
            var getSizes = new GetOption();
            getSizes.SetCommandPrompt(Localization.LocalizeString("Sizes:", 268));
            getSizes.AcceptNothing(true);
            getSizes.AcceptEnterWhenDone(true);
            getSizes.AcceptString(true);
            getSizes.AcceptCustomMessage(true);
            var sizeModes = new[] { Localization.LocalizeString("Uniform", 269), Localization.LocalizeString("NonUniform", 270) };
            // Scale1D true selects list entry 1 (NonUniform) and false selects entry 0 (Uniform).
            // isUniform below is the negation of Scale1D, so the list and the option set shown
            // always agree.
            int modeIndex = m_view_model.Scale1D ? 1 : 0;
            var sizeModeListIdx = getSizes.AddOptionList(Localization.LocalizeString("SizeMode", 767), sizeModes, modeIndex);

            var isUniform = !m_view_model.Scale1D;
            OptionDouble opt_y_start = null;
            OptionDouble opt_y_mid = null;
            OptionDouble opt_y_end = null;
            // Indices of the option set that is not shown stay -1, so the branches for that set
            // never match.
            int idx_y_start = -1, idx_y_mid = -1, idx_y_end = -1;
            OptionDouble opt_x_start = null;
            OptionDouble opt_x_mid = null;
            OptionDouble opt_x_end = null;
            OptionDouble opt_y2_start = null;
            OptionDouble opt_y2_mid = null;
            OptionDouble opt_y2_end = null;
            OptionDouble opt_z_start = null;
            OptionDouble opt_z_mid = null;
            OptionDouble opt_z_end = null;
            int idx_x_start = -1, idx_x_mid = -1, idx_x_end = -1;
            int idx_y2_start = -1, idx_y2_mid = -1, idx_y2_end = -1;
            int idx_z_start = -1, idx_z_mid = -1, idx_z_end = -1;

            // Sizes are shown rounded to the document's display precision.
            if (isUniform)
            {
              opt_y_start = new OptionDouble(Math.Round(m_view_model.YStartSize, doc.ModelDistanceDisplayPrecision));
              opt_y_mid = new OptionDouble(Math.Round(m_view_model.YMidSize, doc.ModelDistanceDisplayPrecision));
              opt_y_end = new OptionDouble(Math.Round(m_view_model.YEndSize, doc.ModelDistanceDisplayPrecision));
              idx_y_start = getSizes.AddOptionDouble(Localization.LocalizeString("Start", 262), ref opt_y_start);
              idx_y_mid = getSizes.AddOptionDouble(Localization.LocalizeString("Mid", 1274), ref opt_y_mid);
              idx_y_end = getSizes.AddOptionDouble(Localization.LocalizeString("End", 263), ref opt_y_end);
            }
            else
            {
              opt_x_start = new OptionDouble(Math.Round(m_view_model.XStartSize, doc.ModelDistanceDisplayPrecision));
              opt_x_mid = new OptionDouble(Math.Round(m_view_model.XMidSize, doc.ModelDistanceDisplayPrecision));
              opt_x_end = new OptionDouble(Math.Round(m_view_model.XEndSize, doc.ModelDistanceDisplayPrecision));
              opt_y2_start = new OptionDouble(Math.Round(m_view_model.YStartSize, doc.ModelDistanceDisplayPrecision));
              opt_y2_mid = new OptionDouble(Math.Round(m_view_model.YMidSize, doc.ModelDistanceDisplayPrecision));
              opt_y2_end = new OptionDouble(Math.Round(m_view_model.YEndSize, doc.ModelDistanceDisplayPrecision));
              opt_z_start = new OptionDouble(Math.Round(m_view_model.ZStartSize, doc.ModelDistanceDisplayPrecision));
              opt_z_mid = new OptionDouble(Math.Round(m_view_model.ZMidSize, doc.ModelDistanceDisplayPrecision));
              opt_z_end = new OptionDouble(Math.Round(m_view_model.ZEndSize, doc.ModelDistanceDisplayPrecision));
              idx_x_start = getSizes.AddOptionDouble(Localization.LocalizeString("XStart", 1275), ref opt_x_start);
              idx_x_mid = getSizes.AddOptionDouble(Localization.LocalizeString("XMid", 1276), ref opt_x_mid);
              idx_x_end = getSizes.AddOptionDouble(Localization.LocalizeString("XEnd", 1283), ref opt_x_end);
              idx_y2_start = getSizes.AddOptionDouble(Localization.LocalizeString("YStart", 2941), ref opt_y2_start);
              idx_y2_mid = getSizes.AddOptionDouble(Localization.LocalizeString("YMid", 3434), ref opt_y2_mid);
              idx_y2_end = getSizes.AddOptionDouble(Localization.LocalizeString("YEnd", 3435), ref opt_y2_end);
              idx_z_start = getSizes.AddOptionDouble(Localization.LocalizeString("ZStart", 3436), ref opt_z_start);
              idx_z_mid = getSizes.AddOptionDouble(Localization.LocalizeString("ZMid", 3437), ref opt_z_mid);
              idx_z_end = getSizes.AddOptionDouble(Localization.LocalizeString("ZEnd", 3438), ref opt_z_end);
            }

            var resSizes = getSizes.Get();
            if (resSizes == GetResult.Cancel || resSizes == GetResult.Nothing)
            {
              break;
            }
            if (resSizes == GetResult.Option)
            {
              var sIndex = getSizes.OptionIndex();
              if (sIndex == sizeModeListIdx)
              {
                var listOption = getSizes.Option().CurrentListOptionIndex;
                m_view_model.Scale1D = listOption == 1;
                m_view_model.OnParametersChanged();
                doc.Views.Redraw();
              }
              else if (isUniform)
              {
                // Editing any size switches UseObjectSize off. Setting a Mid or End value also
                // sets its Use flag to true.
                if (sIndex == idx_y_start)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YStartSize = opt_y_start.CurrentValue;
                }
                else if (sIndex == idx_y_mid)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YUseMidSize = true;
                  m_view_model.YMidSize = opt_y_mid.CurrentValue;
                }
                else if (sIndex == idx_y_end)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YUseEndSize = true;
                  m_view_model.YEndSize = opt_y_end.CurrentValue;
                }
                m_view_model.OnParametersChanged();
                doc.Views.Redraw();
              }
              else
              {
                // The non-uniform branch writes the same Y fields as the uniform branch, plus the
                // X and Z fields, so Y values carry over when SizeMode is switched.
                if (sIndex == idx_x_start)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.XStartSize = opt_x_start.CurrentValue;
                }
                else if (sIndex == idx_x_mid)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.XUseMidSize = true;
                  m_view_model.XMidSize = opt_x_mid.CurrentValue;
                }
                else if (sIndex == idx_x_end)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.XUseEndSize = true;
                  m_view_model.XEndSize = opt_x_end.CurrentValue;
                }
                else if (sIndex == idx_y2_start)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YStartSize = opt_y2_start.CurrentValue;
                }
                else if (sIndex == idx_y2_mid)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YUseMidSize = true;
                  m_view_model.YMidSize = opt_y2_mid.CurrentValue;
                }
                else if (sIndex == idx_y2_end)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.YUseEndSize = true;
                  m_view_model.YEndSize = opt_y2_end.CurrentValue;
                }
                else if (sIndex == idx_z_start)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.ZStartSize = opt_z_start.CurrentValue;
                }
                else if (sIndex == idx_z_mid)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.ZUseMidSize = true;
                  m_view_model.ZMidSize = opt_z_mid.CurrentValue;
                }
                else if (sIndex == idx_z_end)
                {
                  m_view_model.UseObjectSize = false;
                  m_view_model.ZUseEndSize = true;
                  m_view_model.ZEndSize = opt_z_end.CurrentValue;
                }
                m_view_model.OnParametersChanged();
                doc.Views.Redraw();
              }
            }
            }
          }
          else if (index == idxSpacing)
          {
            // Loop so clicking a sub-option (e.g. Relax) returns to the Spacing menu
            // instead of dropping back to the main _ArrayCrv prompt
            while (true)
            {
            var getSpacing = new GetOption();
            getSpacing.SetCommandPrompt(Localization.LocalizeString("Spacing:", 1777));
            getSpacing.AcceptNothing(true);
            getSpacing.AcceptEnterWhenDone(true);
            getSpacing.AcceptString(true);
            getSpacing.AcceptCustomMessage(true);

            // SpacingMode true means Percent. Spacing is stored as a fraction and shown times 100,
            // rounded to two decimals: for example, 0.125 shows as 12.5, and a typed 30 is stored
            // as 0.3.
            var modeToggle = new OptionToggle(m_view_model.SpacingMode, Localization.LocalizeString("Units", 1778), Localization.LocalizeString("Percent", 1779));
            var idxMode = getSpacing.AddOptionToggle(Localization.LocalizeString("SpacingMode", 1809), ref modeToggle);

            var spacingVal = m_view_model.SpacingMode
              ? Math.Round(m_view_model.Spacing * 100.0, 2)
              : Math.Round(m_view_model.Spacing, doc.ModelDistanceDisplayPrecision);
            var spacingOpt = new OptionDouble(spacingVal);
            var idxVal = getSpacing.AddOptionDouble(Localization.LocalizeString("Spacing", 1812), ref spacingOpt);

            var relaxToggle = new OptionToggle(m_view_model.RelaxSpacing, Localization.LocalizeString("Off", 1813), Localization.LocalizeString("On", 1817));
            var idxRelax = getSpacing.AddOptionToggle(Localization.LocalizeString("Relax", 1830), ref relaxToggle);

            var boxRotToggle = new OptionToggle(m_view_model.UseRotationSpacing, Localization.LocalizeString("Off", 1831), Localization.LocalizeString("On", 1846));
            var idxBoxRot = getSpacing.AddOptionToggle(Localization.LocalizeString("BoxRotationSpacing", 1847), ref boxRotToggle);

            var resSp = getSpacing.Get();
            if (resSp == GetResult.Cancel || resSp == GetResult.Nothing)
            {
              break;
            }
            // On Timeout the displayed spacing is refreshed from the view model in the current
            // mode.
            if (resSp == GetResult.Timeout)
            {
              if (m_view_model.SpacingMode)
                spacingOpt.CurrentValue = Math.Round(m_view_model.Spacing * 100.0, 2);
              else
                spacingOpt.CurrentValue = Math.Round(m_view_model.Spacing, doc.ModelDistanceDisplayPrecision);
            }
            else if (resSp == GetResult.Option)
            {
              var sIndex = getSpacing.OptionIndex();
              if (sIndex == idxMode)
              {
                // Switching the mode keeps the stored Spacing and changes only how it is shown.
                m_view_model.SpacingMode = modeToggle.CurrentValue;
                if (m_view_model.SpacingMode)
                  spacingOpt.CurrentValue = Math.Round(m_view_model.Spacing * 100.0, 2);
                else
                  spacingOpt.CurrentValue = Math.Round(m_view_model.Spacing, doc.ModelDistanceDisplayPrecision);
              }
              else if (sIndex == idxVal)
              {
                if (m_view_model.SpacingMode)
                  m_view_model.Spacing = spacingOpt.CurrentValue / 100.0;
                else
                  m_view_model.Spacing = spacingOpt.CurrentValue;
              }
              else if (sIndex == idxRelax) m_view_model.RelaxSpacing = relaxToggle.CurrentValue;
              else if (sIndex == idxBoxRot) m_view_model.UseRotationSpacing = boxRotToggle.CurrentValue;
              m_view_model.OnParametersChanged();
              doc.Views.Redraw();
            }
            }
          }
          else if (index == idxOffset)
          {
            // Offsets sub-menu loop. U, V and N are shown unrounded, and OffsetMode toggles
            // OffsetsAsPercent.
            while (true)
            {
            var getOffsets = new GetOption();
            getOffsets.SetCommandPrompt(Localization.LocalizeString("Offsets:", 1854));
            getOffsets.AcceptNothing(true);
            getOffsets.AcceptEnterWhenDone(true);
            getOffsets.AcceptString(true);
            getOffsets.AcceptCustomMessage(true);

            var uOpt = new OptionDouble(m_view_model.OffsetU);
            var vOpt = new OptionDouble(m_view_model.OffsetV);
            var nOpt = new OptionDouble(m_view_model.OffsetN);
            var idxU = getOffsets.AddOptionDouble(Localization.LocalizeString("UOff", 1950), ref uOpt);
            var idxV = getOffsets.AddOptionDouble(Localization.LocalizeString("VOff", 1951), ref vOpt);
            var idxN = getOffsets.AddOptionDouble(Localization.LocalizeString("NOff", 1952), ref nOpt);

            var modeToggle = new OptionToggle(m_view_model.OffsetsAsPercent, Localization.LocalizeCommandOptionValue("Units", 2292), Localization.LocalizeCommandOptionValue("Percent", 2298));
            var idxMode = getOffsets.AddOptionToggle(Localization.LocalizeCommandOptionName("OffsetMode", 2114), ref modeToggle);

            var resOff = getOffsets.Get();
            if (resOff == GetResult.Cancel || resOff == GetResult.Nothing)
            {
              break;
            }
            if (resOff == GetResult.Timeout)
            {
              uOpt.CurrentValue = m_view_model.OffsetU;
              vOpt.CurrentValue = m_view_model.OffsetV;
              nOpt.CurrentValue = m_view_model.OffsetN;
            }
            else if (resOff == GetResult.Option)
            {
              var oIndex = getOffsets.OptionIndex();
              if (oIndex == idxU) m_view_model.OffsetU = uOpt.CurrentValue;
              else if (oIndex == idxV) m_view_model.OffsetV = vOpt.CurrentValue;
              else if (oIndex == idxN) m_view_model.OffsetN = nOpt.CurrentValue;
              else if (oIndex == idxMode) m_view_model.OffsetsAsPercent = modeToggle.CurrentValue;
              m_view_model.OnParametersChanged();
              doc.Views.Redraw();
            }
            }
          }
          else if (index == idxOrientation)
          {
            while (true)
            {
            var getOrientation = new GetOption();
            getOrientation.SetCommandPrompt(Localization.LocalizeString("Orientation:", 1953));
            getOrientation.AcceptNothing(true);
            getOrientation.AcceptEnterWhenDone(true);
            getOrientation.AcceptString(true);
            getOrientation.AcceptCustomMessage(true);

            // The list positions chosen here are written straight into OrientationSelectedIndex,
            // VerticalAlignmentSelectedIndex and HorizontalAlignmentSelectedIndex, and the current
            // index preselects the matching entry.
            var modes = new[] { Localization.LocalizeString("Curvature", 2022), Localization.LocalizeString("WorldZ", 2023), Localization.LocalizeString("Object", 2024), Localization.LocalizeString("Origin", 2025) };
            var idxMode = getOrientation.AddOptionList(Localization.LocalizeString("OrientMode", 2029), modes, m_view_model.OrientationSelectedIndex);

            var idxPick = getOrientation.AddOption(Localization.LocalizeString("SelOrientObj", 2650));
            var idxClear = getOrientation.AddOption(Localization.LocalizeString("ClearOrient", 2651));

            var vAlignList = new[] { Localization.LocalizeString("Bottom", 2291), Localization.LocalizeString("Center", 2363), Localization.LocalizeString("Top", 2618), Localization.LocalizeString("InPlace", 2625) };
            var idxVAlign = getOrientation.AddOptionList(Localization.LocalizeString("VAlign", 2647), vAlignList, m_view_model.VerticalAlignmentSelectedIndex);

            var hAlignList = new[] { Localization.LocalizeString("Left", 2648), Localization.LocalizeString("Center", 2649), Localization.LocalizeString("Right", 3851), Localization.LocalizeString("InPlace", 3852) };
            var idxHAlign = getOrientation.AddOptionList(Localization.LocalizeString("HAlign", 3853), hAlignList, m_view_model.HorizontalAlignmentSelectedIndex);

            var resOrient = getOrientation.Get();
            if (resOrient == GetResult.Cancel || resOrient == GetResult.Nothing)
            {
              break;
            }
            else if (resOrient == GetResult.Option)
            {
              var oIndex = getOrientation.OptionIndex();
              if (oIndex == idxMode) m_view_model.OrientationSelectedIndex = getOrientation.Option().CurrentListOptionIndex;
              else if (oIndex == idxVAlign) m_view_model.VerticalAlignmentSelectedIndex = getOrientation.Option().CurrentListOptionIndex;
              else if (oIndex == idxHAlign) m_view_model.HorizontalAlignmentSelectedIndex = getOrientation.Option().CurrentListOptionIndex;
              else if (oIndex == idxPick)
              {
                // Picks a single object as the orientation reference, with group selection off,
                // and passes the resolved RhinoObject to ApplyOrientationPick.
                var getObject = new GetObject();
                getObject.SetCommandPrompt(Localization.LocalizeString("Select orientation object", 2652));
                getObject.SubObjectSelect = false;
                getObject.GroupSelect = false;
                getObject.DeselectAllBeforePostSelect = false;
                getObject.AcceptNothing(true);
                getObject.Get();
                if (getObject.CommandResult() == Result.Success && getObject.ObjectCount > 0)
                {
                  var selObj = getObject.Object(0).Object();
                  if (selObj != null)
                  {
                    m_view_model.ApplyOrientationPick(selObj);
                    doc.Objects.UnselectAll();
                    doc.Views.Redraw();
                  }
                }
              }
              else if (oIndex == idxClear)
              {
                m_view_model.OrientationObjectId = Guid.Empty;
                m_view_model.OrientationSelectedIndex = 0; // Back to Curvature
              }
              m_view_model.OnParametersChanged();
              doc.Views.Redraw();
            }
            }
          }
          else if (index == idxCrvOptions)
          {
            while (true)
            {
            var getCurveOptions = new GetOption();
            getCurveOptions.SetCommandPrompt(Localization.LocalizeString("Curve options:", 3854));
            getCurveOptions.AcceptNothing(true);
            getCurveOptions.AcceptEnterWhenDone(true);
            getCurveOptions.AcceptString(true);
            getCurveOptions.AcceptCustomMessage(true);

            var percentToggle = new OptionToggle(m_view_model.UseSpanPercent, Localization.LocalizeString("Off", 264), Localization.LocalizeString("On", 265));
            var idxPercent = getCurveOptions.AddOptionToggle(Localization.LocalizeString("AsPercent", 3855), ref percentToggle);

            var onEndsToggle = new OptionToggle(m_view_model.CenterObjectsOnCurveEnds, Localization.LocalizeString("Off", 264), Localization.LocalizeString("On", 265));
            var idxOnEnds = getCurveOptions.AddOptionToggle(Localization.LocalizeString("OnEnds", 3856), ref onEndsToggle);

            var kinkToggle = new OptionToggle(m_view_model.SnapToKinks, Localization.LocalizeString("Off", 264), Localization.LocalizeString("On", 265));
            var idxKink = getCurveOptions.AddOptionToggle(Localization.LocalizeString("AtKinks", 3857), ref kinkToggle);

            var repeatToggle = new OptionToggle(m_view_model.RepeatSegments, Localization.LocalizeString("Off", 264), Localization.LocalizeString("On", 265));
            // RepeatSegments is listed only while SnapToKinks is on; otherwise idxRepeat stays -1
            // and the guard below never matches it. Because the menu is rebuilt after each change,
            // turning AtKinks on shows the option straight away.
            int idxRepeat = m_view_model.SnapToKinks
              ? getCurveOptions.AddOptionToggle(Localization.LocalizeString("RepeatSegments", 3858), ref repeatToggle)
              : -1;

            var resCurve = getCurveOptions.Get();
            if (resCurve == GetResult.Cancel || resCurve == GetResult.Nothing)
            {
              break;
            }
            else if (resCurve == GetResult.Option)
            {
              var cIndex = getCurveOptions.OptionIndex();
              if (cIndex == idxPercent) m_view_model.UseSpanPercent = percentToggle.CurrentValue;
              else if (cIndex == idxOnEnds) m_view_model.CenterObjectsOnCurveEnds = onEndsToggle.CurrentValue;
              else if (cIndex == idxKink)
              {
                m_view_model.SnapToKinks = kinkToggle.CurrentValue;
              }
              else if (idxRepeat >= 0 && cIndex == idxRepeat)
              {
                m_view_model.RepeatSegments = repeatToggle.CurrentValue;
              }

              m_view_model.OnParametersChanged();
              doc.Views.Redraw();
            }
            }
          }
          else if (index == idxRotation)
          {
            m_view_model.RotationDegrees = rotation_option.CurrentValue;
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxPitch)
          {
            m_view_model.PitchDegrees = pitch_option.CurrentValue;
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else if (index == idxRoll)
          {
            m_view_model.RollDegrees = roll_option.CurrentValue;
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
          else
          {
            m_view_model.OnParametersChanged();
            doc.Views.Redraw();
          }
        }
        else if (res == GetResult.Timeout)
        {
          // On Timeout the value-carrying options are resynchronised from the view model without
          // rebuilding the prompt.
          GetCurveTotalLength();
          m_object_count_option.CurrentValue = Math.Max(0, (int)m_view_model.ObjectCount);
          rotation_option.CurrentValue = m_view_model.RotationDegrees;
          pitch_option.CurrentValue = m_view_model.PitchDegrees;
          roll_option.CurrentValue = m_view_model.RollDegrees;
        }
        else if (res == GetResult.Nothing)
        {
          // Enter is the commit signal and the only exit from the loop that reaches the commit
          // below.
          break;
        }
      }

      // Clear the live preview before committing.
      m_view_model.ClearGrips();
      m_view_model.Conduit.Enabled = false;

      // A commit needs a source: mode 0 with at least one selected object, or mode 1 with a block
      // index of 0 or more. A SelBlock with no match leaves the previous mode in place, so this
      // check judges whatever source was set last.
      bool hasObjective = (m_view_model.ModeSelectedIndex == 0 && m_view_model.SelectedRhinoObjects != null && m_view_model.SelectedRhinoObjects.Length > 0) ||
                          (m_view_model.ModeSelectedIndex == 1 && m_view_model.BlockSelectedIndex >= 0);

      if (!hasObjective)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Nothing selected to array.", 2653));
        if (edit_mode && existing_ids.Count > 0)
        {
          m_view_model.ShowObjectsById(existing_ids);
        }
        doc.Views.Redraw();
        return Result.Cancel;
      }

      if (opt.Result() == GetResult.Cancel)
      {
        if (edit_mode && existing_ids.Count > 0)
        {
          m_view_model.ShowObjectsById(existing_ids);
        }
        doc.Views.Redraw();
        return Result.Cancel;
      }

      // As in the dialog run, the old copies are deleted before the new ones are added.
      if (edit_mode && existing_ids.Count > 0)
      {
        m_view_model.DeleteObjectsById(existing_ids);
      }

      var result = CommitWithHistory(doc, m_view_model);
      // A scripted edit supersedes the prior output, so Between Two
      // dependents need the refresh as well.
      if (result == Result.Success && edit_mode)
      {
        var after = m_view_model.Parameters;
        if (after?.OrientationMode != ArrayCurveOrientationMode.BetweenExisting)
          RefreshDependentBetweens(doc, m_view_model.CurveId, m_view_model.EditEntryParameters, after);
      }
      doc.Views.Redraw();
      return result;
    }

    /// <summary>
    /// Runs the command-line picks that come before the options. First comes a source (objects, a
    /// block definition, Match or LegacyMode), then a path curve or edge, but only if a source was
    /// applied. Returns Cancel on Escape or LegacyMode and Success otherwise, including when
    /// everything is skipped, so callers must check for a missing curve themselves.
    /// </summary>
    private Result PickArrayObjectsAndCurve(RhinoDoc doc)
    {
      bool applied = false;
      bool applied_block = false;

      // Ask for the source first: either a block definition or the scene
      // objects to copy. Enter alone skips it.
      var pickObjects = new GetObject();
      bool hasBlocks = doc.InstanceDefinitions.Count > 0;
      // The block option index is -1 when the document has no blocks. The branch below also tests
      // hasBlocks, so it cannot match in that case.
      int idxUseBlockDef = hasBlocks ? pickObjects.AddOption(Localization.LocalizeString("UseBlockDefinition", 3859)) : -1;
      int idxImportAndMatch = pickObjects.AddOption(Localization.LocalizeString("Match", 2026));
      int idxLegacyMode = pickObjects.AddOption(Localization.LocalizeString("LegacyMode", 1342));
      pickObjects.SetCommandPrompt(Localization.LocalizeString("Select objects to array. Press Enter to skip:", 2659));
      pickObjects.GeometryFilter = ObjectType.AnyObject;
      pickObjects.GroupSelect = true;
      pickObjects.AcceptNothing(true);
      // Preselected objects are not taken, so the source is always picked at this prompt.
      pickObjects.EnablePreSelect(false, true);
      // With a maximum of -1, GetMultiple returns as soon as one object is picked, so the options
      // can be dropped before the rest of the selection is gathered below.
      var pickObjectsResult = pickObjects.GetMultiple(1, -1);
      if (pickObjectsResult == GetResult.Cancel)
        return Result.Cancel;

      if (pickObjectsResult == GetResult.Option && pickObjects.OptionIndex() == idxLegacyMode)
      {
        // Hand over to the legacy command. InCommand is still 1 here (we're
        // mid-RunCommand), so the relaunch is deferred to Idle by the caller
        // via m_run_legacy.
        m_run_legacy = true;
        return Result.Cancel;
      }
      else if (pickObjectsResult == GetResult.Option && pickObjects.OptionIndex() == idxImportAndMatch)
      {
        // Match returns straight away with no path pick; whatever Match sets on the view model is
        // used as it is.
        m_view_model.Match();
        return Result.Success;
      }
      // Only offered when the document has blocks.
      else if (pickObjectsResult == GetResult.Option && hasBlocks && pickObjects.OptionIndex() == idxUseBlockDef)
      {
        // Repeats the block name prompt until a name resolves to a BlockList entry. Escape aborts
        // the whole command, and Enter alone falls back to index 0.
        int blockIndex;
        do
        {
          blockIndex = PromptForBlockIndex(doc, out var blockResult);
          if (blockResult == GetResult.Cancel)
            return Result.Cancel;
          else if (blockResult == GetResult.Nothing)
          {
            blockIndex = 0;
            break;
          }
        } while (blockIndex < 0);

        m_view_model.ModeSelectedIndex = 1;
        m_view_model.BlockSelectedIndex = blockIndex;
        applied_block = true;
      }
      else if (pickObjectsResult == GetResult.Object)
      {
        // The second GetMultiple keeps the first pick, because clear-on-entry is off, and lets the
        // user add more objects until Enter; a maximum of 0 means no upper limit.
        pickObjects.ClearCommandOptions();
        pickObjects.SetCommandPrompt(Localization.LocalizeString("Select objects to array", 3860));
        pickObjects.EnableClearObjectsOnEntry(false);
        pickObjects.DeselectAllBeforePostSelect = false;
        var getObjectsResult = pickObjects.GetMultiple(1, 0);
        if (getObjectsResult == GetResult.Cancel)
          return Result.Cancel;

        var list = new List<RhinoObject>();
        for (int i = 0; i < pickObjects.ObjectCount; i++)
        {
          var ro = pickObjects.Object(i).Object();
          if (ro != null)
            list.Add(ro);
        }
        if (list.Count > 0)
        {
          m_view_model.ModeSelectedIndex = 0;
          m_view_model.SelectedRhinoObjects = list.ToArray();
          applied = true;
        }
      }

      // Without a source the path pick is skipped, and the caller carries on with whatever the
      // view model already holds.
      if (!applied && !applied_block)
        return Result.Success;

      var get = new GetObject();
      get.SetCommandPrompt(Localization.LocalizeString("Select a path curve or edge. Press Enter to skip:", 3393));
      ArrayCurveAdvancedViewModel.ConfigureDrivePathPick(get);
      get.GroupSelect = false;
      get.AcceptNothing(true);
      get.EnablePreSelect(false, true);

      // Repick loop so the "Auto chain" toggle can change without ending the pick.
      var autoChainToggle = ArrayCurveAdvancedViewModel.AddAutoChainToggle(get);
      GetResult get_rc;
      do
      {
        get_rc = get.Get();
      }
      while (get_rc == GetResult.Option);
      // The toggle value is saved to the static s_auto_chain even when the pick is cancelled, so
      // it carries over to the next path pick in the session.
      ArrayCurveAdvancedViewModel.s_auto_chain = autoChainToggle.CurrentValue;

      // Escape at the path prompt cancels the run. Picking an object builds a drive from it using
      // the auto chain setting and applies it.
      if (get_rc == GetResult.Cancel)
        return Result.Cancel;
      else if (get_rc == GetResult.Object)
        m_view_model.ApplyDrivePath(ArrayCurveAdvancedViewModel.BuildDrive(get.Object(0), ArrayCurveAdvancedViewModel.s_auto_chain, doc), true);
      // else: Enter skipped the path pick entirely.
      doc.Objects.UnselectAll(false);
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Resolves a typed block name to an index into m_view_model.BlockList. An exact Find is tried
    /// first; failing that, a case-insensitive substring search accepts the name only when exactly
    /// one definition contains it. For example, door with definitions Door_A and Door_B gives two
    /// matches, so nothing is chosen. Returns -1 on a non-string result, blank input, no match, or
    /// a name missing from BlockList; result tells callers whether Escape or Enter was pressed.
    /// </summary>
    private int PromptForBlockIndex(RhinoDoc doc, out GetResult result)
    {
      var getBlock = new GetString();
      getBlock.SetCommandPrompt(Localization.LocalizeString("Enter block name", 1774));
      getBlock.AcceptNothing(true);

      result = getBlock.Get();
      if (result != GetResult.String)
        return -1;

      var name = getBlock.StringResult();
      if (string.IsNullOrWhiteSpace(name))
        return -1;

      var def = doc.InstanceDefinitions.Find(name);
      if (def == null)
      {
        var matches = new List<InstanceDefinition>();
        for (int i = 0, n = doc.InstanceDefinitions.Count; i < n; i++)
        {
          var candidate = doc.InstanceDefinitions[i];
          if (candidate == null)
            continue;
          if (candidate.Name.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0)
          {
            matches.Add(candidate);
            // Collecting stops after three matches, because the count only has to show whether the
            // match is unique.
            if (matches.Count > 2)
              break;
          }
        }

        if (matches.Count == 1)
          def = matches[0];
      }

      if (def == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Block not found.", 1775));
        return -1;
      }

      var list = m_view_model.BlockList;
      // The index is looked up by name in the view model's list, not the document table, so it can
      // differ from the definition's position in doc.InstanceDefinitions.
      var idx = list.IndexOf(def.Name);
      if (idx < 0)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Block found, but not present in the current block list.", 1776));
      }

      return idx;
    }

    /// <summary>
    /// The handler removes itself first, so the legacy command starts only once. By Idle the
    /// current command has returned, so RunScript does not run nested inside it.
    /// </summary>
    private static void RunLegacyOnIdle(object sender, EventArgs e)
    {
      RhinoApp.Idle -= RunLegacyOnIdle;
      RhinoApp.RunScript("! _ArrayCrvOld", false);
    }

    private void SaveSessionSettings(Result result)
    {
      // Only remember "last used" for committed runs; cancels should not corrupt it.
      if (result != Result.Success)
        return;
      // These are static fields, so the values outlive this view model; RecallSessionSettings
      // reads them back at the start of the next run in the same session.
      m_selected_object_mode = m_view_model.ModeSelectedIndex;
      m_selected_block_index = m_view_model.BlockSelectedIndex;
    }

    /// <summary>
    /// The saved mode is applied unconditionally. The saved block index is applied only in block
    /// mode and only if that index still exists among the document's definitions; otherwise index 0
    /// is used. For example, a saved index of 5 after the document drops to three blocks resets to
    /// 0. With no definitions at all, the view model's own block index is left alone.
    /// </summary>
    private void RecallSessionSettings(RhinoDoc doc)
    {
      if (m_view_model == null)
        return;
      m_view_model.ModeSelectedIndex = m_selected_object_mode;
      if (doc.InstanceDefinitions.Count > 0)
      {
        if (m_selected_object_mode == 1
          && doc.InstanceDefinitions.ElementAtOrDefault(m_selected_block_index) != null)
          m_view_model.BlockSelectedIndex = m_selected_block_index;
        else
          m_view_model.BlockSelectedIndex = 0;
      }
    }

    /// <summary>
    /// Adds the final objects for each target curve the view model enumerates. Each curve's
    /// parameters are serialised to JSON and passed, with that curve's commit transforms, to
    /// AddObjectsToDocument. A history record is written only when a curve exists and history
    /// recording is on.
    /// </summary>
    private Result CommitWithHistory(RhinoDoc doc, ArrayCurveAdvancedViewModel vm)
    {
      if (vm.TargetCurve == null || !Rhino.ApplicationSettings.HistorySettings.RecordingEnabled)
      {
        // Without a curve, or with history recording off, the objects are
        // added without a history record.
        foreach (var (target, drive, from_reference) in vm.EnumerateTargetCurves())
        {
          var np = vm.ParametersForCurve(target, from_reference);
          string npj = ArrayCurveAdvancedParametersJson.Serialize(np);
          vm.AddObjectsToDocument(null, target, drive, npj, vm.CommitTransformsForCurve(target, from_reference, np));
        }
        // ClearCommitAttributes runs once, after the objects for every curve have been added.
        vm.ClearCommitAttributes();
        doc.Views.Redraw();
        return Result.Success;
      }

      // Source ids: the selected objects, or the block definition.
      int mode = vm.ModeSelectedIndex;
      // Mode 0 records the id of every selected object. Mode 1 records only the block definition
      // id, which ReplayHistory reads back as objectList[0].
      var inputObjectIds = mode == 0
        ? vm.SelectedRhinoObjects.Select(c => c.Id).ToArray()
        : new[] { vm.SelectedBlockId };

      // The orientation object rides along as a record input.
      ObjRef orient_ref = null;
      // The orientation object is recorded only when parameters exist and an orientation id is
      // set; otherwise slot 4 is not written.
      if (vm?.Parameters != null && vm.OrientationObjectId != Guid.Empty)
        orient_ref = new ObjRef(doc, vm.OrientationObjectId);

      foreach (var (target, drive, from_reference) in vm.EnumerateTargetCurves())
      {
        // One history record per target curve.
        var p = vm.ParametersForCurve(target, from_reference);
        var json = ArrayCurveAdvancedParametersJson.Serialize(p);
        // drive_ref points at the path object. The record also stores the target curve's domain
        // and the encoded components, so a replay can remap the span and rebuild the same drive.
        var drive_ref = drive.ToObjRef(doc);
        using (var record = new HistoryRecord(this, m_history_version))
        {
          // A failed write aborts the commit with Failure; curves already handled earlier in the
          // loop keep the objects they added.
          if (!WriteHistory(record, drive_ref, json, mode, inputObjectIds, orient_ref,
                    target.Domain, drive.EncodeComponents()))
            return Result.Failure;

          // Selected source objects are record inputs from slot 10 on.
          if (mode == 0 && vm.SelectedRhinoObjects != null && vm.SelectedRhinoObjects.Length > 0)
          {
            // WriteHistory uses slots 0 to 7, so source objects start at 10. The slot advances
            // even for a null entry, which keeps slot 10 + i tied to SelectedRhinoObjects[i].
            int my_input = 10; // first source input slot
            for (int i = 0; i < vm.SelectedRhinoObjects.Length; i++)
            {
              var ro = vm.SelectedRhinoObjects[i];
              if (ro != null)
                record.SetObjRef(my_input, new ObjRef(ro));
              my_input++;
            }
          }

          // The record is passed to AddObjectsToDocument inside the using block, before the record
          // is disposed.
          vm.AddObjectsToDocument(record, target, drive, json,
            vm.CommitTransformsForCurve(target, from_reference, p));
        }
      }
      vm.ClearCommitAttributes();
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// After an edit to a path curve, rebuild every Between Two array on that
    /// curve against the largest other array on it, which serves as the
    /// reference.
    /// </summary>
    private void RefreshDependentBetweens(
      RhinoDoc doc, Guid editedCurveId,
      ArrayCurveAdvancedParameters editedBefore, ArrayCurveAdvancedParameters editedAfter)
    {
      if (doc == null || editedCurveId == Guid.Empty)
        return;

      // With history recording off the cascade does nothing, because each rebuild is written with
      // its own history record.
      if (!Rhino.ApplicationSettings.HistorySettings.RecordingEnabled)
        return;

      // Collect every ArrayCrv derivative on the curve, keyed by command instance.
      var instances = new Dictionary<Guid, List<RhinoObject>>();
      // Scans every object in the document; only stamped objects on the edited curve that have a
      // command instance are grouped, and each group is one array.
      foreach (var ro in doc.Objects.GetObjectList(ObjectType.AnyObject))
      {
        var ud = ArrayCurveAdvancedUserData.TryGet(ro);
        if (ud == null || ud.CurveId != editedCurveId || ud.CommandInstance == Guid.Empty)
          continue;
        if (ud.SelfId != Guid.Empty && ud.SelfId != ro.Id)
          continue; // copy stamped for another object
        if (!instances.TryGetValue(ud.CommandInstance, out var copies))
        {
          copies = new List<RhinoObject>();
          instances[ud.CommandInstance] = copies;
        }
        copies.Add(ro);
      }
      // A single array on the curve has nothing to serve as a reference, so nothing is rebuilt.
      if (instances.Count <= 1)
        return;

      // Between Two arrays are rebuilt; the largest other array is the reference.
      Guid reference_id = Guid.Empty;
      int reference_count = -1;
      var betweens = new List<List<RhinoObject>>();
      foreach (var copies in instances.Values)
      {
        // Whether an array is Between Two is read from the parameters stamped on its first copy.
        var parameters = ArrayCurveAdvancedParametersJson.Deserialize(ArrayCurveAdvancedUserData.TryGet(copies[0])?.ParametersJson);
        if (parameters != null && parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting)
        {
          betweens.Add(copies);
        }
        else if (copies.Count > reference_count)
        {
          // Ties keep the first array found, because only a strictly larger count replaces the
          // reference. For example, with non-Between arrays of 4, 7 and 7 copies, the first 7
          // reached is chosen.
          reference_count = copies.Count;
          reference_id = copies[0].Id;
        }
      }
      if (betweens.Count == 0 || reference_id == Guid.Empty)
        return;

      // The reference is carried forward as its first copy's id, plus the command instance read
      // back from that copy's stamp.
      var reference_instance = ArrayCurveAdvancedUserData.TryGet(doc.Objects.FindId(reference_id))?.CommandInstance ?? Guid.Empty;
      if (reference_instance == Guid.Empty)
        return;

      foreach (var copies in betweens)
        RebuildBetween(doc, copies, editedCurveId, reference_instance, reference_id, editedBefore, editedAfter);
    }

    /// <summary>
    /// Replaces the copies of one Between Two array with a fresh layout
    /// against the reference array, recorded with its own history record.
    /// </summary>
    private void RebuildBetween(
      RhinoDoc doc, List<RhinoObject> existingCopies, Guid curveId,
      Guid referenceInstance, Guid referenceId,
      ArrayCurveAdvancedParameters editedBefore, ArrayCurveAdvancedParameters editedAfter)
    {
      // Settings come from the first copy's stamp. Missing or unreadable parameter JSON leaves the
      // array untouched.
      var ud = ArrayCurveAdvancedUserData.TryGet(existingCopies[0]);
      var parameters = ArrayCurveAdvancedParametersJson.Deserialize(ud?.ParametersJson);
      if (parameters == null)
        return;

      // Alignments that followed the edited array keep following it.
      if (editedBefore != null && editedAfter != null)
      {
        // For example, if this array's vertical alignment equalled the edited array's old value
        // and the edit changed it, this array takes the new value. An alignment that already
        // differed before the edit is kept.
        if (parameters.VerticalAlignment == editedBefore.VerticalAlignment)
          parameters.VerticalAlignment = editedAfter.VerticalAlignment;
        if (parameters.HorizontalAlignment == editedBefore.HorizontalAlignment)
          parameters.HorizontalAlignment = editedAfter.HorizontalAlignment;
      }

      // The path is rebuilt from the stamped curve id and encoded components. If it no longer
      // resolves, the copies are left as they are.
      var drive = new DriveReference(curveId, DriveReference.DecodeComponents(ud.CurveComponentsEncoded));
      var curve = drive.ResolveCurve(doc);
      if (curve == null)
        return;

      // Layout inputs come from the reference array: its parameters along the curve, and its
      // orientation applied to this array's parameters, with the geometry used for orientation
      // returned separately.
      var reference_params = ArrayCurveAdvancedViewModel.GatherReferenceParams(doc, referenceInstance, curve);
      var oriented = ArrayCurveAdvancedViewModel.ApplyReferenceOrientation(parameters, doc, referenceInstance, out var orientation_geometry);
      string json = ArrayCurveAdvancedParametersJson.Serialize(parameters);

      int mode;
      Guid[] source_ids;
      RhinoObject[] sources = null;
      List<Transform> transforms;
      // Block mode needs the stamped definition to still exist. Source mode needs at least one
      // source object still in the document.
      if (ud.WasBlockMode)
      {
        var definition = doc.InstanceDefinitions.FindId(ud.BlockDefinitionId);
        if (definition == null)
          return;
        mode = 1;
        source_ids = new[] { ud.BlockDefinitionId };
        transforms = ArrayCurveAdvanced.ComputeArrayBetween(curve, definition, reference_params, oriented, orientation_geometry, null).ToList();
      }
      else
      {
        // One source object per source index, taken from the copies' stamps.
        var by_source_index = new SortedDictionary<int, RhinoObject>();
        foreach (var copy in existingCopies)
        {
          var copy_ud = ArrayCurveAdvancedUserData.TryGet(copy);
          // Only the first copy seen for each SourceIndex is used. The SortedDictionary yields
          // sources in SourceIndex order, so source_ids and the input slots below follow the
          // original source order.
          if (copy_ud == null || copy_ud.SourceObjectId == Guid.Empty || by_source_index.ContainsKey(copy_ud.SourceIndex))
            continue;
          var source = doc.Objects.FindId(copy_ud.SourceObjectId);
          if (source != null)
            by_source_index[copy_ud.SourceIndex] = source;
        }
        if (by_source_index.Count == 0)
          return;

        sources = by_source_index.Values.ToArray();
        mode = 0;
        source_ids = sources.Select(s => s.Id).ToArray();
        var geometry = sources.Select(s => s.Geometry).ToArray();
        transforms = ArrayCurveAdvanced.ComputeArrayBetween(curve, geometry, reference_params, oriented, orientation_geometry, null).ToList();
      }
      // An empty layout leaves the old copies in place, because nothing is deleted until
      // transforms exist.
      if (transforms == null || transforms.Count == 0)
        return;

      // A separate view model handles the relayout, so the command's m_view_model is not
      // disturbed. The old copies are deleted before the new ones are added.
      var ref_vm = new ArrayCurveAdvancedViewModel(doc);
      ref_vm.PrepareForRelayout(mode, sources, ud.BlockDefinitionId, referenceId);
      ref_vm.DeleteObjectsById(existingCopies.Select(o => o.Id).ToList());

      using (var record = new HistoryRecord(this, m_history_version))
      {
        // The reference array's copy is recorded as the orientation object in slot 4. When this
        // array is replayed, ReplayHistory reads that copy's stamp to find the reference instance.
        if (!WriteHistory(record, drive.ToObjRef(doc), json, mode, source_ids,
          new ObjRef(doc, referenceId), curve.Domain, drive.EncodeComponents()))
          return;

        if (mode == 0 && sources != null)
        {
          // Unlike the commit run, the slot advances only for non-null sources.
          int input = 10;
          foreach (var source in sources)
          {
            if (source != null)
              record.SetObjRef(input++, new ObjRef(source));
          }
        }

        ref_vm.AddObjectsToDocument(record, curve, drive, json, transforms);
      }
    }

    /// <summary>
    /// Reads back the slots WriteHistory fills: 0 drive object, 1 parameter JSON, 2 source mode, 3
    /// source ids, 4 orientation object, 5 and 6 domain min and max, 7 encoded drive components.
    /// Returns false on a version mismatch or when any of slots 0 to 3 is missing; slots 4 to 7 are
    /// optional.
    /// </summary>
    public bool ReadHistory(
      Rhino.DocObjects.ReplayHistoryData replay,
      ref Rhino.DocObjects.ObjRef objRef,
      ref string json,
      ref int objectMode,
      ref System.Guid[] objectList,
      ref Rhino.DocObjects.ObjRef orientationObject,
      ref Rhino.Geometry.Interval driveDomain,
      ref string driveComponentsEncoded)
    {
      // Records written at a different history version are not replayed.
      if (m_history_version != replay.HistoryVersion)
        return false;

      objRef = replay.GetRhinoObjRef(0);
      if (objRef is null)
        return false;
      if (!replay.TryGetString(1, out json))
        return false;
      if (!replay.TryGetInt(2, out objectMode))
        return false;

      if (!replay.TryGetGuids(3, out objectList))
        return false;
      orientationObject = replay.GetRhinoObjRef(4);
      // A missing domain becomes an interval of unset values, which is not valid, so ReplayHistory
      // spans the whole curve instead of remapping.
      if (!replay.TryGetDouble(5, out var d0) || !replay.TryGetDouble(6, out var d1))
        driveDomain = new Rhino.Geometry.Interval(Rhino.RhinoMath.UnsetValue, Rhino.RhinoMath.UnsetValue);
      else
        driveDomain = new Rhino.Geometry.Interval(d0, d1);
      // A missing component string becomes empty rather than failing the read.
      if (!replay.TryGetString(7, out driveComponentsEncoded))
        driveComponentsEncoded = string.Empty;

      return true;
    }

    /// <summary>
    /// Writes the record slots in the layout ReadHistory expects, and returns false on any failed
    /// write. Null strings are written as empty, and slot 4 is written only when an orientation
    /// object is given. Source objects are not written here; callers add them from slot 10 on.
    /// </summary>
    public bool WriteHistory(
      Rhino.DocObjects.HistoryRecord history,
      Rhino.DocObjects.ObjRef objRef,
      string json,
      int objectMode,
      System.Guid[] objectList,
      Rhino.DocObjects.ObjRef orientationObject,
      Rhino.Geometry.Interval driveDomain,
      string driveComponentsEncoded)
    {
      if (!history.SetObjRef(0, objRef))
        return false;
      if (!history.SetString(1, json ?? string.Empty))
        return false;
      if (!history.SetInt(2, objectMode))
        return false;
      if (!history.SetGuids(3, objectList))
        return false;
      // The orientation object is optional.
      if (orientationObject != null && !history.SetObjRef(4, orientationObject))
        return false;

      if (!history.SetDouble(5, driveDomain.Min))
        return false;
      if (!history.SetDouble(6, driveDomain.Max))
        return false;
      return history.SetString(7, driveComponentsEncoded ?? string.Empty);
    }

    /// <summary>
    /// Rebuilds an array when one of its inputs changes. It reads the record, resolves the drive
    /// curve, remaps the span and recomputes the transforms. Under a fresh history record it then
    /// updates the copies that still exist in their slots and adds copies for empty slots. History
    /// recording is forced on while this runs and restored in finally, including after an
    /// exception, in which case the method returns false.
    /// </summary>
    protected override bool ReplayHistory(Rhino.DocObjects.ReplayHistoryData replay)
    {
      bool history_enabled = Rhino.ApplicationSettings.HistorySettings.RecordingEnabled;
      Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = true;
      try
      {
        var doc = replay?.Document;
        if (doc == null)
          return false;

        Rhino.DocObjects.ObjRef drive_ref = null;
        string json = string.Empty;
        int mode = 0;
        Guid[] objectList = null;
        Rhino.DocObjects.ObjRef orientation_object = null;
        Interval drive_domain = default(Interval);
        string drive_components_encoded = string.Empty;
        if (!ReadHistory(replay, ref drive_ref, ref json, ref mode, ref objectList, ref orientation_object, ref drive_domain, ref drive_components_encoded))
          return false;

        Guid path_obj_id = drive_ref?.ObjectId ?? Guid.Empty;
        var drive_components = DriveReference.DecodeComponents(drive_components_encoded);
        // Recorded components take precedence; with none, the drive comes from the object
        // reference alone. The re-encoded components are what the new record and the copies'
        // stamps store.
        var drive = drive_components.Length > 0 ? new DriveReference(path_obj_id, drive_components) : DriveReference.FromObjRef(drive_ref);
        string new_drive_components_encoded = drive.EncodeComponents();
        var target = drive.ResolveCurve(doc);
        if (target == null)
          return false;

        var parameters = ArrayCurveAdvancedParametersJson.Deserialize(json);
        if (parameters == null)
          return false;

        // Keep the span where it was on the curve: remap it from the recorded
        // domain, or span the whole curve when no domain was recorded.
        if (drive_domain.IsValid)
        {
          // For example, a recorded domain of 0 to 10 and a new domain of 0 to 20 turn a start of
          // 2.5 into 5.
          RemapSpanToDomain(parameters, drive_domain, target.Domain);
        }
        else if (target.Domain.IsValid)
        {
          parameters.StartLocation = target.Domain.Min;
          parameters.EndLocation = target.Domain.Max;
        }
        // The adjusted parameters are re-serialised, so the new record and every stamp carry the
        // remapped span.
        json = ArrayCurveAdvancedParametersJson.Serialize(parameters);

        // orientation_geometry_id is set only when the orientation object still yields geometry.
        var orientation_geometry = orientation_object?.Geometry();
        var orientation_geometry_id = orientation_geometry != null
          ? orientation_object.ObjectId
          : Guid.Empty;

        List<RhinoObject> source_objects = null;
        InstanceDefinition source_def = null;
        Guid source_def_id = Guid.Empty;
        List<Transform> transforms;
        if (mode == 0)
        {
          // Source mode fails the replay if any recorded source is gone or has geometry outside
          // the supported list, since UpdateResultToGeometry can write back only those types.
          if (objectList == null || objectList.Length == 0)
            return false;

          source_objects = new List<RhinoObject>(objectList.Length);
          foreach (var id in objectList)
          {
            var obj = doc.Objects.FindId(id);
            if (obj == null)
              return false;
            source_objects.Add(obj);
          }

          foreach (var obj in source_objects)
          {
            if (!IsHistorySupported(obj.Geometry))
              return false;
          }

          var sources = source_objects.Select(o => o.Geometry).ToArray();
          // Between Two finds its reference through the stamp on the orientation object, which
          // RebuildBetween records in slot 4.
          if (parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting)
          {
            var reference_instance = ArrayCurveAdvancedUserData.TryGet(orientation_object?.Object())?.CommandInstance ?? Guid.Empty;
            var reference_params = ArrayCurveAdvancedViewModel.GatherReferenceParams(doc, reference_instance, target);
            var oriented = ArrayCurveAdvancedViewModel.ApplyReferenceOrientation(parameters, doc, reference_instance, out var reference_geometry);
            transforms = ArrayCurveAdvanced.ComputeArrayBetween(target, sources, reference_params, oriented, reference_geometry, null).ToList();
          }
          else
          {
            transforms = ArrayCurveAdvanced.ComputeArray(target, sources, parameters, orientation_geometry, null).ToList();
          }
        }
        else if (mode == 1)
        {
          // Block mode uses only the first recorded id, the definition id.
          source_def_id = objectList != null && objectList.Length > 0 ? objectList[0] : Guid.Empty;
          if (source_def_id == Guid.Empty)
            return false;
          source_def = doc.InstanceDefinitions.FindId(source_def_id);
          if (source_def == null)
            return false;

          if (parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting)
          {
            var reference_instance = ArrayCurveAdvancedUserData.TryGet(orientation_object?.Object())?.CommandInstance ?? Guid.Empty;
            var reference_params = ArrayCurveAdvancedViewModel.GatherReferenceParams(doc, reference_instance, target);
            var oriented = ArrayCurveAdvancedViewModel.ApplyReferenceOrientation(parameters, doc, reference_instance, out var reference_geometry);
            transforms = ArrayCurveAdvanced.ComputeArrayBetween(target, source_def, reference_params, oriented, reference_geometry, null).ToList();
          }
          else
          {
            transforms = ArrayCurveAdvanced.ComputeArray(target, source_def, parameters, orientation_geometry, null).ToList();
          }
        }
        else
        {
          return false;
        }
        if (transforms == null || transforms.Count == 0)
          return false;

        // Block mode has one source. Expected copies are sources times transforms, so 2 sources
        // and 5 transforms give 10 slots.
        int source_count = mode == 0 ? source_objects.Count : 1;
        int transform_count = transforms.Count;

        // Pair the surviving copies with their (source, member) slots and
        // pick up the command instance and group they belong to.
        var surviving_copies = new Dictionary<(int source_index, int member_index), ReplayHistoryResult>();
        // template is the first existing result; new block instances copy its attributes.
        RhinoObject template = null;
        Guid command_instance = Guid.Empty;
        int group_index = -1;
        foreach (var result in replay.Results)
        {
          var existing = result?.ExistingObject;
          if (existing == null)
            continue;

          var ud = ArrayCurveAdvancedUserData.TryGet(existing);
          // A stamp whose SelfId names a different object belongs to that object and is ignored,
          // so copied stamps do not claim a slot.
          if (ud != null && ud.SelfId != Guid.Empty && ud.SelfId != existing.Id)
            continue;

          if (template == null)
            template = existing;

          // group_index is the first group of the first result that has any groups; new copies
          // join that group.
          if (group_index < 0)
          {
            var groups = existing.Attributes?.GetGroupList();
            if (groups != null && groups.Length > 0)
              group_index = groups[0];
          }

          if (ud != null)
          {
            if (command_instance == Guid.Empty)
              command_instance = ud.CommandInstance;
            var key = (ud.SourceIndex, ud.MemberIndex);
            // The first result seen for a slot wins, and later duplicates for that slot are not
            // updated in place.
            if (ud.SourceIndex >= 0 && ud.MemberIndex >= 0 && !surviving_copies.ContainsKey(key))
              surviving_copies[key] = result;
          }
        }
        // With no stamped result, a new command instance id is created, so all copies written
        // below share one id.
        if (command_instance == Guid.Empty)
          command_instance = Guid.NewGuid();

        var result_ids = new HashSet<Guid>();
        foreach (var result in replay.Results)
        {
          var existing = result?.ExistingObject;
          if (existing != null)
            result_ids.Add(existing.Id);
        }

        // Copies of this command that are not among the results still hold
        // their slot; no new copy is added there.
        var occupied_slots = new HashSet<(int, int)>();
        foreach (var ro in doc.Objects.GetObjectList(ObjectType.AnyObject))
        {
          if (result_ids.Contains(ro.Id))
            continue;
          var ud = ArrayCurveAdvancedUserData.TryGet(ro);
          // Matching is by command instance, so copies of other arrays never block a slot here.
          if (ud == null || ud.CommandInstance != command_instance || ud.SourceIndex < 0 || ud.MemberIndex < 0)
            continue;
          if (ud.SelfId == Guid.Empty || ud.SelfId == ro.Id)
            occupied_slots.Add((ud.SourceIndex, ud.MemberIndex));
        }

        // Block mode needs the definition's table index for AddInstanceObject; in source mode the
        // value is -1 and is not used.
        int block_index = mode == 1 ? doc.InstanceDefinitions.InstanceDefinitionIndex(source_def_id, true) : -1;
        var added_ids = new List<Guid>();
        int updated_count = 0;
        using (var record = new HistoryRecord(this, m_history_version))
        {
          // The new record stores the remapped JSON, the current curve domain and the re-encoded
          // components, so the next replay remaps from this domain.
          if (!WriteHistory(record, drive_ref, json, mode, objectList, orientation_object, target.Domain, new_drive_components_encoded))
            return false;

          if (mode == 0)
          {
            int input = 10;
            foreach (var source in source_objects)
            {
              if (source != null)
                record.SetObjRef(input++, new ObjRef(source));
            }
          }

          for (int source_index = 0; source_index < source_count; source_index++)
          {
            // For an instance source, its transform is kept in the stamp as OriginalTransform;
            // other sources keep Identity.
            var original_transform = Transform.Identity;
            Guid source_id = Guid.Empty;
            RhinoObject source = null;
            if (mode == 0)
            {
              source = source_objects[source_index];
              source_id = source.Id;
              if (source is InstanceObject source_instance)
                original_transform = source_instance.InstanceXform;
            }

            for (int member_index = 0; member_index < transform_count; member_index++)
            {
              // Each slot gets a fresh stamp with its source and member indices; SelfId is filled
              // in once the object's id is known.
              var ud = new ArrayCurveAdvancedUserData
              {
                CommandInstance = command_instance,
                ParametersJson = json,
                CurveId = path_obj_id,
                CurveComponentsEncoded = new_drive_components_encoded,
                OrientationGeometryId = orientation_geometry_id,
              };
              ud.BlockDefinitionId = mode == 1 ? source_def_id : Guid.Empty;
              ud.SourceObjectId = source_id;
              ud.WasBlockMode = mode == 1;
              ud.OriginalTransform = original_transform;
              ud.SourceIndex = mode == 1 ? 0 : source_index;
              ud.MemberIndex = member_index;
              ud.HasBaseline = mode == 0 && source != null;
              // A baseline of the source's tracked attributes is stored only in source mode with a
              // resolved source.
              ud.Baseline = mode != 0 || source == null
                ? default(ArrayCurveTrackedAttributes)
                : ArrayCurveTrackedAttributes.From(source.Attributes);

              if (surviving_copies.TryGetValue((source_index, member_index), out var existing_result))
              {
                // Update the surviving copy in place.
                GeometryBase geometry;
                if (mode == 0)
                {
                  // The source geometry is duplicated before it is moved, so the source itself is
                  // not changed; a failed duplicate skips the slot.
                  geometry = source.Geometry?.Duplicate();
                  if (geometry == null)
                    continue;
                  geometry.Transform(transforms[member_index]);
                }
                else
                {
                  geometry = new InstanceReferenceGeometry(source_def_id, transforms[member_index]);
                }

                var existing = existing_result.ExistingObject;
                ud.SelfId = existing != null ? existing.Id : Guid.Empty;
                var existing_ud = ArrayCurveAdvancedUserData.TryGet(existing);
                // ResolveEditAttributes combines the copy's current attributes, its stamp and the
                // source attributes. BuildAttributes then strips old stamps, leaving groups as
                // they are, before the new stamp is attached.
                var edit_attributes = ArrayCurveAdvancedViewModel.ResolveEditAttributes(
                  existing.Attributes, existing_ud, mode == 0 && source != null ? source.Attributes : null);
                var attributes = BuildAttributes(doc, edit_attributes, false, -1);
                attributes.UserData.Add(ud);
                // Only successful updates count toward updated_count, which feeds the Idle report.
                if (UpdateResultToGeometry(existing_result, geometry, attributes))
                  updated_count++;
              }
              else if (mode == 0)
              {
                // A new member of a grown array: copy the source into place.
                if (!occupied_slots.Contains((source_index, member_index)))
                {
                  // Transform with deleteOriginal false copies the source into place and returns
                  // the new id, or Guid.Empty on failure.
                  var id = doc.Objects.Transform(source.Id, transforms[member_index], false);
                  if (id != Guid.Empty)
                  {
                    ud.SelfId = id;
                    // The copy takes the source's attributes without its groups, and joins
                    // group_index if one was found.
                    var attributes = BuildAttributes(doc, source, true, group_index);
                    attributes.UserData.Add(ud);
                    doc.Objects.ModifyAttributes(id, attributes, true);
                    // Copies made by Transform get the record through SetHistory; block instances
                    // below get it through AddInstanceObject.
                    doc.Objects.FindId(id)?.SetHistory(record);
                    added_ids.Add(id);
                  }
                }
              }
              else if (!occupied_slots.Contains((source_index, member_index)))
              {
                // New block instances copy the attributes of the template result.
                var attributes = BuildAttributes(doc, template, true, group_index);
                attributes.UserData.Add(ud);
                var id = doc.Objects.AddInstanceObject(block_index, transforms[member_index], attributes, record, false);
                if (id != Guid.Empty)
                {
                  ud.SelfId = id;
                  doc.Objects.ModifyAttributes(id, attributes, true);
                  added_ids.Add(id);
                }
              }
            }
          }
        }

        // When no result belonged to a group, the newly added copies are put into a fresh group of
        // their own.
        if (group_index < 0 && added_ids.Count > 0)
          doc.Groups.Add(added_ids);

        int expected_count = source_count * transform_count;
        if (expected_count > 0)
        {
          // The expected count is taken from this replay, while the engine count accumulates
          // across replays until Idle. The handler is re-subscribed so only one report is pending.
          m_pending_update_count = expected_count;
          m_pending_engine_count += updated_count + added_ids.Count;
          RhinoApp.Idle -= ReportHistoryUpdate;
          RhinoApp.Idle += ReportHistoryUpdate;
        }
        return true;
      }
      catch
      {
        return false;
      }
      finally
      {
        Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = history_enabled;
      }
    }

    // Counts from the replays of one history update, reported once on Idle.
    private int m_pending_update_count;
    private int m_pending_engine_count;

    /// <summary>
    /// Writes the message only when a count is pending and differs from the number of copies
    /// updated or added. For example, 10 expected with 10 handled prints nothing, while 10 expected
    /// with 8 handled prints the message with 10. Both counters are reset afterwards.
    /// </summary>
    private void ReportHistoryUpdate(object sender, EventArgs e)
    {
      RhinoApp.Idle -= ReportHistoryUpdate;
      if (m_pending_update_count > 0 && m_pending_engine_count != m_pending_update_count)
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("History updated {0} objects.", 2027), m_pending_update_count));
      m_pending_update_count = 0;
      m_pending_engine_count = 0;
    }

    /// <summary>
    /// Overload that takes a source object; a null basis falls back to the document's default
    /// attributes.
    /// </summary>
    private static ObjectAttributes BuildAttributes(RhinoDoc doc, RhinoObject basis, bool stripGroups, int addGroupIndex)
    {
      return BuildAttributes(doc, basis != null ? basis.Attributes : null, stripGroups, addGroupIndex);
    }

    /// <summary>
    /// Copies the basis attributes without any ArrayCurveAdvanced stamp,
    /// optionally out of all groups and into the given group, and visible.
    /// </summary>
    private static ObjectAttributes BuildAttributes(RhinoDoc doc, ObjectAttributes basisAttributes, bool stripGroups, int addGroupIndex)
    {
      var attributes = basisAttributes?.Duplicate() ?? doc.CreateDefaultAttributes();
      // Walks backwards, so removing a stamp does not shift the entries still to be checked.
      for (int i = attributes.UserData.Count - 1; i >= 0; i--)
      {
        if (attributes.UserData[i] is ArrayCurveAdvancedUserData stamp)
          attributes.UserData.Remove(stamp);
      }
      if (stripGroups)
        attributes.RemoveFromAllGroups();
      if (addGroupIndex >= 0)
        attributes.AddToGroup(addGroupIndex);
      // Set to visible so a copy of a hidden source does not stay hidden.
      attributes.Visible = true;
      return attributes;
    }

    /// <summary>
    /// Maps the span's start and end from the recorded curve domain onto the
    /// current one, so the span keeps its relative place on the curve.
    /// </summary>
    private static void RemapSpanToDomain(ArrayCurveAdvancedParameters parameters, Interval oldDomain, Interval newDomain)
    {
      // Returns without change when either domain is invalid, the old domain has zero length, or
      // both domains already match.
      if (parameters == null || !oldDomain.IsValid || !newDomain.IsValid)
        return;

      double old_len = oldDomain.Max - oldDomain.Min;
      if (Math.Abs(old_len) <= RhinoMath.ZeroTolerance)
        return;
      if (Math.Abs(oldDomain.Min - newDomain.Min) <= RhinoMath.ZeroTolerance
        && Math.Abs(oldDomain.Max - newDomain.Max) <= RhinoMath.ZeroTolerance)
        return;

      double new_len = newDomain.Max - newDomain.Min;
      double Remap(double t)
      {
        // Positions are clamped to the old domain, so a start recorded past its end lands on the
        // new end: with old 0 to 10 and new 0 to 20, t = 12 maps to 20.
        double normalized = (t - oldDomain.Min) / old_len;
        if (normalized < 0.0)
          normalized = 0.0;
        else if (normalized > 1.0)
          normalized = 1.0;
        return newDomain.Min + normalized * new_len;
      }

      parameters.StartLocation = Remap(parameters.StartLocation);
      parameters.EndLocation = Remap(parameters.EndLocation);
    }

    /// <summary>
    /// Lists the same geometry types UpdateResultToGeometry can write back. ReplayHistory rejects
    /// any source whose geometry is not one of them.
    /// </summary>
    public static bool IsHistorySupported(GeometryBase geo)
    {
      return geo is Point
        || geo is PointCloud
        || geo is Extrusion
        || geo is Brep
        || geo is Surface
        || geo is Mesh
        || geo is SubD
        || geo is Curve
        || geo is Hatch
        || geo is TextEntity
        || geo is TextDot
        || geo is Leader
        || geo is LinearDimension
        || geo is RadialDimension
        || geo is AngularDimension
        || geo is InstanceReferenceGeometry;
    }

    /// <summary>
    /// Dispatches on the concrete geometry type to the matching ReplayHistoryResult update, and
    /// returns false for any other type. Extrusion is tested before Surface because in RhinoCommon
    /// an Extrusion is also a Surface; testing Surface first would send it to UpdateToSurface.
    /// </summary>
    private static bool UpdateResultToGeometry(ReplayHistoryResult result, GeometryBase geo, ObjectAttributes attrs)
    {
      if (geo is Point point)
        return result.UpdateToPoint(point.Location, attrs);
      if (geo is PointCloud point_cloud)
        return result.UpdateToPointCloud(point_cloud, attrs);
      if (geo is Extrusion extrusion)
        return result.UpdateToExtrusion(extrusion, attrs);
      if (geo is Brep brep)
        return result.UpdateToBrep(brep, attrs);
      if (geo is Surface surface)
        return result.UpdateToSurface(surface, attrs);
      if (geo is Mesh mesh)
        return result.UpdateToMesh(mesh, attrs);
      if (geo is SubD subd)
        return result.UpdateToSubD(subd, attrs);
      if (geo is Curve curve)
        return result.UpdateToCurve(curve, attrs);
      if (geo is Hatch hatch)
        return result.UpdateToHatch(hatch, attrs);
      if (geo is TextEntity text)
        return result.UpdateToText(text, attrs);
      if (geo is TextDot text_dot)
        return result.UpdateToTextDot(text_dot, attrs);
      if (geo is Leader leader)
        return result.UpdateToLeader(leader, attrs);
      if (geo is LinearDimension linear_dimension)
        return result.UpdateToLinearDimension(linear_dimension, attrs);
      if (geo is RadialDimension radial_dimension)
        return result.UpdateToRadialDimension(radial_dimension, attrs);
      if (geo is AngularDimension angular_dimension)
        return result.UpdateToAngularDimension(angular_dimension, attrs);
      if (geo is InstanceReferenceGeometry instance_reference)
        return result.UpdateToInstanceReferenceGeometry(instance_reference, attrs);
      return false;
    }

    #region Double-Click Edit Trigger

    /// <summary>
    /// Attaches the one-and-only double-click watcher. It lives for the rest
    /// of the session once attached, but reacts only while an
    /// ArrayCurveAdvanced derivative is selected.
    /// </summary>
    internal static void EnsureDoubleClickWatcher()
    {
      // The static field turns the calls made after later successful runs into no-ops.
      if (m_double_click_watcher != null)
        return;
      m_double_click_watcher = new DoubleClickWatcher();
      m_double_click_watcher.Enabled = true;
    }

    // Latest session settings
    private static int m_selected_object_mode;
    /// <summary>
    /// Both default to 0, so the first run in a session starts in mode 0 with block index 0.
    /// </summary>
    private static int m_selected_block_index;

    private static DoubleClickWatcher m_double_click_watcher;
    /// <summary>
    /// Replaced at the start of each run. Helpers such as PromptForBlockIndex and
    /// RecallSessionSettings read it, so they work only after a run has set it.
    /// </summary>
    private ArrayCurveAdvancedViewModel m_view_model;

    /// <summary>
    /// Double-click watcher: a plain left double-click while a derivative is
    /// selected cancels the default handling and launches the command, which
    /// enters edit mode from the selection.
    /// </summary>
    private sealed class DoubleClickWatcher : MouseCallback
    {
      /// <summary>
      /// Ignores buttons other than the left one, and clicks made with Ctrl or Shift held.
      /// </summary>
      protected override void OnMouseDoubleClick(MouseCallbackEventArgs e)
      {
        if (e.MouseButton != MouseButton.Left || e.CtrlKeyDown || e.ShiftKeyDown)
          return;

        // Never cut into a command in progress.
        if (RhinoApp.InCommand() > 0)
          return;

        var doc = e.View?.Document;
        if (doc == null)
          return;

        // Trigger only while a derivative is selected; otherwise Rhino's own
        // double-click behaviour applies.
        bool derivative_context = false;
        // Only the selected objects are checked, and one stamped object is enough.
        foreach (var obj in doc.Objects.GetSelectedObjects(false, false))
        {
          if (ArrayCurveAdvancedUserData.TryGet(obj) != null)
          {
            derivative_context = true;
            break;
          }
        }

        if (!derivative_context)
          return;

        // Rhino's default double-click handling is cancelled only in this case.
        e.Cancel = true;
        // Command scripts cannot run inside a mouse handler: hop to Idle.
        RhinoApp.Idle -= RunOnIdle;
        RhinoApp.Idle += RunOnIdle;
      }

      /// <summary>
      /// Removes itself first, so one double-click launches the command only once.
      /// </summary>
      private static void RunOnIdle(object sender, EventArgs e)
      {
        RhinoApp.Idle -= RunOnIdle;
        // The selection carries the target into the command's edit mode.
        RhinoApp.RunScript("_NoEcho ! _ArrayCrv", false);
      }
    }

    #endregion
  }
}
