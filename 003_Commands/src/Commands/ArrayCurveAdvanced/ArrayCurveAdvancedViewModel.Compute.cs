/*
 * Recomputes the array transforms along the target curve after a parameter change, then brings
 * every viewport grip in line with the result. OnParametersChanged returns at once while edits are
 * being applied, a mode transition is under way or a compute is already running. Otherwise it
 * prunes deleted source objects and runs ComputeTransforms with an ESC-polling callback while an
 * escape handler is subscribed. On cancel it restores spacing and keeps the previous transforms.
 * After a successful compute it stores GripTransforms, then adds, repositions or removes each grip
 * by mode, scale mode, active box axes and the per-axis mid and end toggles, and finally refreshes
 * the conduit and the bound properties. CalculatedTransforms and the ComputeTransforms overloads
 * all delegate to ComputeTransformsWith with the shared m_parameters.
 */
using Eto.Forms;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Text.Json;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.ArrayCurveAdvanced
{
  public partial class ArrayCurveAdvancedViewModel : ViewModel
  {
    /// <summary>
    /// Every grip created here is registered with Document.ViewUserInterface under the command's Id
    /// and kept in an m_*_grip field, and a null field means that grip is absent, so removal must
    /// always null the field as well.
    /// </summary>
    public void OnParametersChanged()
    {
      // These three guards stop re-entry: m_computing stays true for the whole compute, so a
      // property change raised from inside the compute cannot start a nested one.
      if (m_applying_edits) return;
      if (m_in_mode_transition) return;
      if (m_computing) return;
      // Cleared before any early return below, so m_gc_valid is false even when ESC later cancels
      // this compute.
      m_gc_valid = false;
      RefreshPaletteIfNeeded();
      // A selected object counts as gone when it is null or Document.Objects.Find no longer
      // resolves its runtime serial number; the conduit's preview object is cleared only when at
      // least one was dropped.
      if (m_selected_rhino_objects.Any(o => o == null || Document.Objects.Find(o.RuntimeSerialNumber) == null))
      {
        m_selected_rhino_objects = m_selected_rhino_objects.Where(o => o != null && Document.Objects.Find(o.RuntimeSerialNumber) != null).ToArray();
        Conduit.PreviewObject = null;
      }
      // Called after pruning so the metrics are taken only from objects still present in the
      // document.
      UpdateSourceGeometryMetrics();
      // Record spacing before this compute so we can write back the effective value.
      // Only notify the UI when the value actually changed.
      double spacingAnchor = m_parameters.Spacing;

      // Reset for every compute: the handler sets m_escape_pressed, and m_prompt_shown tells the
      // finally block whether the busy prompt replaced the command prompt.
      m_escape_pressed = false;
      m_prompt_shown   = false;
      m_busy_prompt    = Rhino.UI.Localization.LocalizeString(
        "Calculating array... Press ESC to cancel", 2028);
      // Start fresh.
      m_escape_pump_timer = Stopwatch.StartNew();

      // Captured before the compute so the prompt can be put back exactly as it was.
      string cmdPromptBefore        = RhinoApp.CommandPrompt;
      // The handler only records the key press; this method checks the flag after the finally
      // block to decide whether to discard the result.
      EventHandler escapeKeyHandler = (s, e) => { m_escape_pressed = true; };
      // Hide grips owned by the Curve section when the target curve is cleared.
      void RemoveCurveGrips()
      {
        if (m_start_grip is not null) { Document.ViewUserInterface.Remove(m_start_grip); m_start_grip = null; }
        if (m_end_grip   is not null) { Document.ViewUserInterface.Remove(m_end_grip);   m_end_grip   = null; }
      }

      // Removes all sixteen source-related grips (size, offset, rotation, spacing, roll and pitch)
      // while leaving the start and end curve grips alone.
      void RemoveAllNonCurveGrips()
      {
        if (m_start_size_grip        is not null) { Document.ViewUserInterface.Remove(m_start_size_grip);        m_start_size_grip        = null; }
        if (m_start_size_grip_xneg   is not null) { Document.ViewUserInterface.Remove(m_start_size_grip_xneg);   m_start_size_grip_xneg   = null; }
        if (m_start_size_grip_zpos   is not null) { Document.ViewUserInterface.Remove(m_start_size_grip_zpos);   m_start_size_grip_zpos   = null; }
        if (m_start_size_grip_corner is not null) { Document.ViewUserInterface.Remove(m_start_size_grip_corner); m_start_size_grip_corner = null; }
        if (m_end_size_grip          is not null) { Document.ViewUserInterface.Remove(m_end_size_grip);          m_end_size_grip          = null; }
        if (m_end_size_grip_xneg     is not null) { Document.ViewUserInterface.Remove(m_end_size_grip_xneg);     m_end_size_grip_xneg     = null; }
        if (m_end_size_grip_zpos     is not null) { Document.ViewUserInterface.Remove(m_end_size_grip_zpos);     m_end_size_grip_zpos     = null; }
        if (m_end_size_grip_corner   is not null) { Document.ViewUserInterface.Remove(m_end_size_grip_corner);   m_end_size_grip_corner   = null; }
        if (m_mid_size_grip          is not null) { Document.ViewUserInterface.Remove(m_mid_size_grip);          m_mid_size_grip          = null; }
        if (m_n_offset_grip          is not null) { Document.ViewUserInterface.Remove(m_n_offset_grip);          m_n_offset_grip          = null; }
        if (m_rotation_grip          is not null) { Document.ViewUserInterface.Remove(m_rotation_grip);          m_rotation_grip          = null; }
        if (m_spacing_grip           is not null) { Document.ViewUserInterface.Remove(m_spacing_grip);           m_spacing_grip           = null; }
        if (m_roll_grip              is not null) { Document.ViewUserInterface.Remove(m_roll_grip);              m_roll_grip              = null; }
        if (m_pitch_grip             is not null) { Document.ViewUserInterface.Remove(m_pitch_grip);             m_pitch_grip             = null; }
        if (m_mid_size_grip_xneg     is not null) { Document.ViewUserInterface.Remove(m_mid_size_grip_xneg);     m_mid_size_grip_xneg     = null; }
        if (m_mid_size_grip_zneg     is not null) { Document.ViewUserInterface.Remove(m_mid_size_grip_zneg);     m_mid_size_grip_zneg     = null; }
      }

      // Creates the green start and red end point grips the first time a target curve exists,
      // bound to StartLocation and EndLocation, and moves both to the current curve points on
      // every compute.
      void UpdateCurveGrips()
      {
        if (TargetCurve is not null)
        {
          // Listeners reading CalculatedTransforms trigger another full ComputeTransforms with no
          // cancel callback.
          RaisePropertyChanged(nameof(CalculatedTransforms));
          ObjectPivot = ComputeObjectPivot();
          if (m_start_grip is null)
          {
            m_start_grip = new PointGrip(this, Color.Green,
              () => StartLocation, v => StartLocation = v);
            Document.ViewUserInterface.Add(m_start_grip, ArrayCurveAdvancedCommand.Instance.Id);
          }
          // StartLocation is used as a curve parameter here, not as a length along the curve.
          m_start_grip.GripLocation = TargetCurve.PointAt(StartLocation);
          if (m_end_grip is null)
          {
            m_end_grip = new PointGrip(this, Color.Red,
              () => EndLocation, v => EndLocation = v);
            Document.ViewUserInterface.Add(m_end_grip, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_end_grip.GripLocation = TargetCurve.PointAt(EndLocation);
        }
        else
        {
          RemoveCurveGrips();
        }
        // Runs even when the source grips are hidden below, so a disabled spacing control always
        // loses its grip.
        if (m_spacing_grip is not null && !SpacingControlEnabled)
        {
          Document.ViewUserInterface.Remove(m_spacing_grip);
          m_spacing_grip = null;
        }
      }

      // Combined size grip factory.
      AxisSizeGrip MakeAxisGrip(bool end, Color color,
        Func<double> get, Action<double> set, Func<Transform> xf,
        AxisSizeGrip.AxisDirection dir)
        => new AxisSizeGrip(this, end, color, get, set, xf, dir);

      // Grips receive these as delegates, so they read GripTransforms each time they are
      // evaluated; the first and last transforms are used, or Identity when the list is null or
      // empty.
      Transform StartXf() => GripTransforms is { Count: > 0 } ? GripTransforms[0] : Transform.Identity;
      Transform EndXf()   => GripTransforms is { Count: > 0 } ? GripTransforms[GripTransforms.Count - 1] : Transform.Identity;

      // Subscribed only around the compute; the finally block unsubscribes and clears m_computing
      // even if ComputeTransforms throws.
      RhinoApp.EscapeKeyPressed += escapeKeyHandler;
      m_computing = true;
      List<Transform> newTransforms;
      try
      {
        // PollEscapeCancel is the cancel callback, so a long compute can stop early once ESC has
        // been pressed.
        newTransforms = ComputeTransforms(PollEscapeCancel);
      }
      finally
      {
        RhinoApp.EscapeKeyPressed -= escapeKeyHandler;
        m_computing = false;
        // Always restore the command prompt once busy-prompt mode started.
        if (m_prompt_shown)
        {
          RhinoApp.SetCommandPrompt(cmdPromptBefore);
          m_prompt_shown = false;
        }
      }

      // Returning here skips the GripTransforms assignment, the grip updates and UpdateConduit, so
      // the viewport keeps the last completed result.
      if (m_escape_pressed)
      {
        m_parameters.Spacing = spacingAnchor; // revert any mid-compute spacing edits
        return;                                // preserve last valid transforms on ESC
      }

      GripTransforms = newTransforms;
      // Notify the view of the effective spacing only when the value actually changed.
      if (Math.Abs(m_parameters.Spacing - spacingAnchor) > RhinoMath.ZeroTolerance)
      {
        RaisePropertyChanged(nameof(Spacing));
        RaisePropertyChanged(nameof(SpacingDisplay));
      }
      // Curve grips are refreshed before the hide check, so the start and end handles stay visible
      // even with no source chosen.
      UpdateCurveGrips();

      // Example: in mode 0 with every selected object deleted, or in mode 1 with SelectedBlockId
      // equal to Guid.Empty, all source grips are removed.
      bool hideSourceGrips =
        (ModeSelectedIndex == 0 && !m_selected_rhino_objects.Any()) ||
        (ModeSelectedIndex == 1 && SelectedBlockId == Guid.Empty);

      if (hideSourceGrips)
      {
        RemoveAllNonCurveGrips();
        // The conduit is still refreshed so the preview matches the new transforms.
        UpdateConduit();
        // Raise so the view re-renders the transform count label.
        RaisePropertyChanged(nameof(TransformCount));
        return;
      }

      Color VGC = m_palette.VAxisColor; // V span / start size
      Color UGC = m_palette.UAxisColor; // U span / mid size
      Color WGC = m_palette.WAxisColor; // W span / end size
      // Create/remove source grips directly after each compute.

      const double minAxisSizeForGrip = 1e-4; // suppress grips for near-zero (invisible/negligible) axes

      // An axis counts only when its box extent exceeds 1e-4; for example, a flat source with
      // m_box_z of 0 gets no Z size grips.
      bool xActive = m_box_x > minAxisSizeForGrip;
      bool yActive = m_box_y > minAxisSizeForGrip;
      bool zActive = m_box_z > minAxisSizeForGrip;
      bool anyObjAxisActive = xActive || yActive || zActive;

      // A null Parameters is treated as non-uniform scaling.
      bool scaleUniform = Parameters != null && Parameters.ScaleMode == ArrayCurveScaleMode.Uniform;

      // Start size: per-axis grips for non-uniform scaling, a single corner grip for uniform scaling.
      bool startSize3way = !scaleUniform;
      // Non-uniform layout: the corner grip is removed, then one grip is kept per active axis, at
      // +Y, -X and +Z of the start transform.
      if (!scaleUniform)
      {
        if (m_start_size_grip_corner is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_corner);
          m_start_size_grip_corner = null;
        }
        if (yActive)
        {
          if (m_start_size_grip is null)
          {
            // The Y grip passes the dragged value straight to YStartSize, with no m_min_value
            // check.
            m_start_size_grip = MakeAxisGrip(false, VGC,
              () => YStartSize,
              v => YStartSize = v,
              StartXf, AxisSizeGrip.AxisDirection.PlusY);
            Document.ViewUserInterface.Add(m_start_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip.UpdateGripLocation();
        }
        else if (m_start_size_grip is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip);
          m_start_size_grip = null;
        }
        if (xActive)
        {
          if (m_start_size_grip_xneg is null)
          {
            // A dragged value within ZeroTolerance of m_min_value is stored as 1.0 rather than as
            // that value.
            m_start_size_grip_xneg = MakeAxisGrip(false, UGC,
              () => XStartSize,
              v => XStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              StartXf, AxisSizeGrip.AxisDirection.MinusX);
            Document.ViewUserInterface.Add(m_start_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_xneg.UpdateGripLocation();
        }
        else if (m_start_size_grip_xneg is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_xneg);
          m_start_size_grip_xneg = null;
        }
        if (zActive)
        {
          if (m_start_size_grip_zpos is null)
          {
            m_start_size_grip_zpos = MakeAxisGrip(false, WGC,
              () => ZStartSize,
              v => ZStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              StartXf, AxisSizeGrip.AxisDirection.PlusZ);
            Document.ViewUserInterface.Add(m_start_size_grip_zpos, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_zpos.UpdateGripLocation();
        }
        else if (m_start_size_grip_zpos is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_zpos);
          m_start_size_grip_zpos = null;
        }
      }
      else
      {
        // Uniform layout: the three per-axis grips are removed, and one corner grip stands in for
        // all axes whenever any axis is active.
        if (m_start_size_grip is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip);
          m_start_size_grip = null;
        }
        if (m_start_size_grip_xneg is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_xneg);
          m_start_size_grip_xneg = null;
        }
        if (m_start_size_grip_zpos is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_zpos);
          m_start_size_grip_zpos = null;
        }
        if (anyObjAxisActive)
        {
          if (m_start_size_grip_corner is null)
          {
            // The corner grip reads and writes only YStartSize, which carries the uniform size.
            m_start_size_grip_corner = MakeAxisGrip(false, WGC,
              () => YStartSize,
              v => YStartSize = v,
              StartXf, AxisSizeGrip.AxisDirection.Corner);
            Document.ViewUserInterface.Add(m_start_size_grip_corner, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_corner.UpdateGripLocation();
        }
        else if (m_start_size_grip_corner is not null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_corner);
          m_start_size_grip_corner = null;
        }
      }

      // The mid X and Z grips exist only in non-uniform mode, and each one also needs its axis
      // active and its mid toggle on.
      bool doMid    = YUseMidSize && yActive;
      bool doMidXNeg = (!scaleUniform && XUseMidSize) && xActive;
      bool doMidZNeg = (!scaleUniform && ZUseMidSize) && zActive;

      // A mid grip built for PlusY is removed and rebuilt as Corner rather than being switched in
      // place.
      if (scaleUniform && anyObjAxisActive && YUseMidSize)
      {
        if (m_mid_size_grip is not null
          && m_mid_size_grip.CurrentMode != MidSizeGrip.AxisDirection.Corner)
        {
          Document.ViewUserInterface.Remove(m_mid_size_grip);
          m_mid_size_grip = null;
        }
        if (m_mid_size_grip is null)
        {
          m_mid_size_grip = new MidSizeGrip(this, WGC,
            () => YMidSize,
            v => YMidSize = v,
            () =>
            {
              // The mid grip sits on the placement transform when that is valid and otherwise
              // falls back to the mid-span transform.
              var t = GetMidPlacementTransform();
              return t.IsValid ? t : GetMidSpanTransform();
            }, MidSizeGrip.AxisDirection.Corner);
          Document.ViewUserInterface.Add(m_mid_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip.UpdateGripLocation();
      }
      else if (doMid)
      {
        // The reverse case: a leftover Corner mid grip is replaced with a PlusY one.
        if (m_mid_size_grip is not null
          && m_mid_size_grip.CurrentMode == MidSizeGrip.AxisDirection.Corner)
        {
          Document.ViewUserInterface.Remove(m_mid_size_grip);
          m_mid_size_grip = null;
        }
        if (m_mid_size_grip is null)
        {
          m_mid_size_grip = new MidSizeGrip(this, m_palette.VAxisColor,
            () => YMidSize,
            v => YMidSize = v,
            () =>
            {
              var t = GetMidPlacementTransform();
              return t.IsValid ? t : GetMidSpanTransform();
            }, MidSizeGrip.AxisDirection.PlusY);
          Document.ViewUserInterface.Add(m_mid_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip.UpdateGripLocation();
      }
      else if (m_mid_size_grip is not null)
      {
        Document.ViewUserInterface.Remove(m_mid_size_grip);
        m_mid_size_grip = null;
      }

      if (doMidXNeg)
      {
        if (m_mid_size_grip_xneg is null)
        {
          m_mid_size_grip_xneg = new MidSizeGrip(this, m_palette.UAxisColor,
            () => XMidSize,
            v => XMidSize = v,
            () =>
            {
              var t = GetMidPlacementTransform();
              return t.IsValid ? t : GetMidSpanTransform();
            }, MidSizeGrip.AxisDirection.MinusX);
          Document.ViewUserInterface.Add(m_mid_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip_xneg.UpdateGripLocation();
      }
      else if (m_mid_size_grip_xneg is not null)
      {
        Document.ViewUserInterface.Remove(m_mid_size_grip_xneg);
        m_mid_size_grip_xneg = null;
      }

      if (doMidZNeg)
      {
        if (m_mid_size_grip_zneg is null)
        {
          m_mid_size_grip_zneg = new MidSizeGrip(this, m_palette.WAxisColor,
            () => ZMidSize,
            v => ZMidSize = v,
            () =>
            {
              var t = GetMidPlacementTransform();
              return t.IsValid ? t : GetMidSpanTransform();
            }, MidSizeGrip.AxisDirection.PlusZ);
          Document.ViewUserInterface.Add(m_mid_size_grip_zneg, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip_zneg.UpdateGripLocation();
      }
      else if (m_mid_size_grip_zneg is not null)
      {
        Document.ViewUserInterface.Remove(m_mid_size_grip_zneg);
        m_mid_size_grip_zneg = null;
      }

      // End size: same layout strategy as start size.
      // Per-axis enabled flags.
      bool endEnableY      =  YUseEndSize;
      // Each end toggle only permits its grip; the grip also needs the matching box axis to be
      // active.
      bool endEnableX      =  XUseEndSize;
      bool endEnableZ      =  ZUseEndSize;
      bool endAnyAxisEnabled = endEnableY || endEnableX || endEnableZ;

      // Reuses the start-size decision so the end grips follow the same per-axis or corner layout
      // as the start grips.
      if (startSize3way)
      {
        if (m_end_size_grip_corner is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_corner);
          m_end_size_grip_corner = null;
        }
        // Example: with m_box_y above 1e-4 but YUseEndSize false, the +Y end grip is removed.
        if (yActive && endEnableY)
        {
          if (m_end_size_grip is null)
          {
            m_end_size_grip = MakeAxisGrip(true, VGC,
              () => YEndSize,
              v => YEndSize = v,
              EndXf, AxisSizeGrip.AxisDirection.PlusY);
            Document.ViewUserInterface.Add(m_end_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_end_size_grip.UpdateGripLocation();
        }
        else if (m_end_size_grip is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip);
          m_end_size_grip = null;
        }
        if (xActive && endEnableX)
        {
          if (m_end_size_grip_xneg is null)
          {
            m_end_size_grip_xneg = MakeAxisGrip(true, UGC,
              () => XEndSize,
              v => XEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              EndXf, AxisSizeGrip.AxisDirection.MinusX);
            Document.ViewUserInterface.Add(m_end_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_end_size_grip_xneg.UpdateGripLocation();
        }
        else if (m_end_size_grip_xneg is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_xneg);
          m_end_size_grip_xneg = null;
        }
        if (zActive && endEnableZ)
        {
          if (m_end_size_grip_zpos is null)
          {
            m_end_size_grip_zpos = MakeAxisGrip(true, WGC,
              () => ZEndSize,
              v => ZEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              EndXf, AxisSizeGrip.AxisDirection.PlusZ);
            Document.ViewUserInterface.Add(m_end_size_grip_zpos, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_end_size_grip_zpos.UpdateGripLocation();
        }
        else if (m_end_size_grip_zpos is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_zpos);
          m_end_size_grip_zpos = null;
        }
      }
      else
      {
        if (m_end_size_grip is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip);
          m_end_size_grip = null;
        }
        if (m_end_size_grip_xneg is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_xneg);
          m_end_size_grip_xneg = null;
        }
        if (m_end_size_grip_zpos is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_zpos);
          m_end_size_grip_zpos = null;
        }
        // Example: in uniform mode with only ZUseEndSize on and only m_box_z active, the corner
        // end grip still appears and edits YEndSize.
        if (anyObjAxisActive && endAnyAxisEnabled)
        {
          if (m_end_size_grip_corner is null)
          {
            m_end_size_grip_corner = MakeAxisGrip(true, WGC,
              () => YEndSize,
              v => YEndSize = v,
              EndXf, AxisSizeGrip.AxisDirection.Corner);
            Document.ViewUserInterface.Add(m_end_size_grip_corner, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_end_size_grip_corner.UpdateGripLocation();
        }
        else if (m_end_size_grip_corner is not null)
        {
          Document.ViewUserInterface.Remove(m_end_size_grip_corner);
          m_end_size_grip_corner = null;
        }
      }

      // N Offset grip, pinned at the start transform.
      if (m_n_offset_grip is null)
      {
        // The offset, rotation, roll and pitch grips are created once and then only repositioned
        // on each compute while a source exists.
        m_n_offset_grip = new VerticalOffsetGrip(this, m_palette.WAxisColor,
          () => OffsetN, v => OffsetN = v, StartXf);
        Document.ViewUserInterface.Add(m_n_offset_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }
      m_n_offset_grip.UpdateGripLocation();

      // Rotation grip, pinned at the start transform.
      if (m_rotation_grip is null)
      {
        m_rotation_grip = new RotationGrip(this, m_palette.WAxisColor,
          () => RotationDegrees, v => RotationDegrees = v, StartXf);
        Document.ViewUserInterface.Add(m_rotation_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }
      m_rotation_grip.UpdateGripLocation();

      // Spacing grip (gold). Only created when SpacingControlEnabled is true.
      if (m_spacing_grip is null && SpacingControlEnabled)
      {
        m_spacing_grip = new SpacingGrip(this, Color.Gold,
          () => Spacing, v => Spacing = v, StartXf);
        Document.ViewUserInterface.Add(m_spacing_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }
      // The same enabled check guards the update, so it never dereferences a grip that was not
      // created.
      if (SpacingControlEnabled)
        m_spacing_grip.UpdateGripLocation();

      // Radial roll grip (U-axis color) — modifies RollDegrees, pinned at the start transform.
      if (m_roll_grip is null)
      {
        m_roll_grip = new RollGrip(this, UGC,
          () => RollDegrees, v => RollDegrees = v, StartXf);
        Document.ViewUserInterface.Add(m_roll_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }
      m_roll_grip.UpdateGripLocation();

      // Radial pitch grip (V-axis color) — modifies PitchDegrees, pinned at the start transform.
      if (m_pitch_grip is null)
      {
        m_pitch_grip = new PitchGrip(this, VGC,
          () => PitchDegrees, v => PitchDegrees = v, StartXf);
        Document.ViewUserInterface.Add(m_pitch_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }
      m_pitch_grip.UpdateGripLocation();

      // Called after all grips are placed, so the conduit draws the transforms stored in
      // GripTransforms.
      UpdateConduit();
      RaisePropertyChanged(nameof(TransformCount));
      // Update DisplayedObjectCount alongside TransformCount.
      RaisePropertyChanged(nameof(DisplayedObjectCount));

      // These are raised again whenever objects exist, even when spacing was already raised above.
      if (ObjectCount > 0)
      {
        // Re-raise so the view refreshes the spacing controls.
          RaisePropertyChanged(nameof(Spacing));
          RaisePropertyChanged(nameof(SpacingDisplay));
          RaisePropertyChanged(nameof(SpacingControlEnabled));
      }

      // Example: with five conduit transforms the label reads "Auto ( 5 )" in its localized form,
      // and a null conduit, a null list or an empty list gives "( 0 )".
      ObjectCountLabel = Conduit?.Transforms?.Count is int c and > 0
        ? $"{Rhino.UI.Localization.LocalizeString("Auto", 2958)} ( {Conduit?.Transforms?.Count} )"
        : $"{Rhino.UI.Localization.LocalizeString("Auto", 2958)} ( 0 )";
    }

    /// <summary>
    /// Nothing is cached: every read runs a full compute from the current curve and parameters, and
    /// the compute cannot be cancelled.
    /// </summary>
    public IEnumerable<Transform> CalculatedTransforms
        => ComputeTransforms(cancelRequested: null);

    /// <summary>
    /// Uses the current TargetCurve; the overload below lets a caller supply a different curve with
    /// the same parameters.
    /// </summary>
    private List<Transform> ComputeTransforms(Func<bool> cancelRequested)
        => ComputeTransformsWith(TargetCurve, m_parameters, cancelRequested);

    /// <summary>Uses the supplied curve and the same m_parameters as preview.</summary>
    private List<Transform> ComputeTransforms(Curve curve, Func<bool> cancelRequested)
        => ComputeTransformsWith(curve, m_parameters, cancelRequested);
  }
}
