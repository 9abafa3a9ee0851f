using Eto.Forms;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Display;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.Input;
using System.Globalization;

namespace Commands.Commands.ArrayCurveAdvanced
{
  partial class ArrayCurveAdvancedViewModel
  {
    #region Supporting Grips

    partial class AxisSizeGrip : DirectionGripUserInterfaceObject
    {
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        bool shiftDown = (Keyboard.Modifiers & Keys.Shift) != 0;
        const double tol = 1e-6;

        // build frame+anchor on drag start
        if (!m_is_dragging)
        {
          m_is_dragging = true;

          if (UseConstraintMode)
          {
            // One-time latch at drag start: "Repeat first config" keeps every handle on the first segment.
            Transform xfoSeg;
            if (UseRepeatFirstSegmentMode && TryGetFirstSegmentEndTransform(out xfoSeg))
            {
              m_latched_seg = true;
              m_latched_seg_index = -1;
              m_latched_seg_transform = xfoSeg;
            }
            else
            {
              // If the first-segment frame is not available, the fallback is the grip transform
              // that lies furthest along the first G1 segment. Nothing is latched when that search
              // fails or its transform is invalid.
              m_latched_seg = (UseRepeatFirstSegmentMode && TryGetSegmentEndIndex(out m_latched_seg_index) && TryGetTransformByIndex(m_latched_seg_index, out m_latched_seg_transform));
            }
            // The frame is fixed once at drag start. Later grip transform updates do not move the
            // axis while the drag is in progress.
            m_drag_transform = m_latched_seg ? m_latched_seg_transform : m_get_transform();
          }
          else
          {
            m_drag_transform = m_get_transform();
            Transform xfoSeg;
            if (UseRepeatFirstSegmentMode && TryGetFirstSegmentEndTransform(out xfoSeg))
              m_drag_transform = xfoSeg;
          }

          // An invalid frame falls back to identity, which makes the drag run along world axes in
          // place of failing.
          if (!m_drag_transform.IsValid)
            m_drag_transform = Transform.Identity;

          // Special-case: Corner → drag along the diagonal of the Y/Z half-extents
          if (m_axis_dir == AxisDirection.Corner)
          {
            m_drag_anchor_center = m_vm.ObjectPivot;
            m_drag_anchor_center.Transform(m_drag_transform);

            double x, y, z;
            GetXyzSizes(out x, out y, out z);

            const double halfMin = 0.05;                          // clamp min half-extents
            // Half-extents are floored at halfMin so the corner vector keeps a usable direction
            // and length when a size is zero or near zero.
            double hy = Math.Max(y * 0.5, halfMin);
            double hz = Math.Max(z * 0.5, halfMin);

            // The second and third columns of the frame are its local Y and Z directions. If a
            // column cannot be unitized, the matching world axis is used.
            Vector3d u = new Vector3d(m_drag_transform.M01, m_drag_transform.M11, m_drag_transform.M21);
            if (!u.Unitize()) u = Vector3d.YAxis;

            Vector3d w = new Vector3d(m_drag_transform.M02, m_drag_transform.M12, m_drag_transform.M22);
            if (!w.Unitize()) w = Vector3d.ZAxis;

            // Use the true corner direction so the grip is centered with the overlay.
            Vector3d cornerVec = u * hy + w * hz;
            double cornerLen = cornerVec.Length;
            // A degenerate corner vector falls back to the local Y direction. In that case
            // cornerLen is near zero and the ratio below falls back to 1.
            if (!cornerVec.Unitize()) cornerVec = u;

            m_drag_axis = cornerVec;
            m_start_len = cornerLen;

            // Pick the largest axis as the one that drives the corner
            if (y >= x && y >= z)
            {
              m_driver_axis_index = 1;   // Y
              m_drag_ratio = cornerLen > Rhino.RhinoMath.ZeroTolerance
                ? (y * 0.5) / cornerLen
                : 1.0;
            }
            else if (x >= z)
            {
              m_driver_axis_index = 0;   // X
              m_drag_ratio = cornerLen > Rhino.RhinoMath.ZeroTolerance
                ? (x * 0.5) / cornerLen
                : 1.0;
            }
            else
            {
              m_driver_axis_index = 2;   // Z
              m_drag_ratio = cornerLen > Rhino.RhinoMath.ZeroTolerance
                ? (z * 0.5) / cornerLen
                : 1.0;
            }
          }
          else
          {
            // Single-axis behavior
            m_drag_anchor_center = m_vm.ObjectPivot;
            m_drag_anchor_center.Transform(m_drag_transform);

            m_drag_axis = AxisFromTransform(m_drag_transform, m_axis_dir);

            double size = GetAxisSizeClamped();
            double halfSize = size * 0.5;
            // The anchor is moved back by half the size so that the projected distance from the
            // anchor is the full size.
            m_drag_anchor_center = m_drag_anchor_center - (m_drag_axis * halfSize);
            m_start_len = size;
          }

          // This is a long ray that starts at the anchor. It is used both as the gumball
          // constraint and for projecting the cursor.
          m_drag_axis_line = new Line(m_drag_anchor_center, m_drag_anchor_center + m_drag_axis * 10000.0);
          Constrain(m_drag_axis_line);

          var clickOnAxis = m_drag_axis_line.ClosestPoint(newLocation, true);
          // Distance of the click along the drag axis from the anchor. Its difference from the
          // start length is stored so the first drag frame reproduces the current size and the
          // handle does not jump under the cursor.
          m_start_proj = (clickOnAxis - m_drag_anchor_center) * m_drag_axis;
          m_drag_offset = m_start_proj - m_start_len;
        }

        // Compute metric for this axis (used for both single-axis and driver-axis for Corner).
        var projOnAxis = m_drag_axis_line.ClosestPoint(newLocation, true);
        double proj = (projOnAxis - m_drag_anchor_center) * m_drag_axis;
        // The size follows the cursor minus the offset taken at drag start. It is clamped to
        // MinHalfWidth so dragging past the anchor cannot give a zero or negative size.
        double size_new = proj - m_drag_offset;
        if (size_new < MinHalfWidth)
          size_new = MinHalfWidth;

        double size_new_previw;

        // For the diagonal grip, we need to take into account the resizing that occured on first grips first and convert size into
        // full millimeters size to work in known measures. 
        if (m_axis_dir == AxisDirection.Corner)
        {
          // For the diagonal, the travel is measured along the unit corner vector. Multiplying by
          // m_drag_ratio gives the driver axis half-extent, and the factor 2 turns it into a full
          // size. Example: y=4, z=3 gives hy=2, hz=1.5, cornerLen=2.5 and ratio 0.8, so a travel
          // of 2.5 becomes 2.5*0.8*2 = 4.
          size_new_previw = size_new * m_drag_ratio * 2;
        }
        else
        {
          size_new_previw = size_new;
        }


        if (shiftDown)
        {
          // Snapping applies to the full preview size, not the raw travel, so the steps match the
          // numbers shown in the label.
          size_new_previw = Math.Round(size_new_previw / m_shift_increment) * m_shift_increment;

          // If we rounded down below the allowed minimum, clamp back up
          // Need to recalculate the actual contribution to the size though and use that as boundary
          // This way rounding up the value to the minimum makes sense since it will also be rounded up 
          // to the selected increment. 
          double minContribution = m_axis_dir == AxisDirection.Corner
            ? MinHalfWidth * m_drag_ratio * 2
            : MinHalfWidth;
          if (size_new_previw < minContribution)
            size_new_previw = minContribution;
        }

        // For the diagonal, the comparison is against the driver axis start or end size, which are
        // the values SetPrimaryAxisSize changes. An end grip reads the end sizes in place of the
        // start sizes.
        double prev_size = (m_axis_dir == AxisDirection.Corner)
            ? (m_driver_axis_index == 0 ? m_vm.XStartSize :
               m_driver_axis_index == 2 ? m_vm.ZStartSize : m_vm.YStartSize)
            : GetPrimaryAxisSize();
        if (m_is_end_grip)
        {
          prev_size = (m_axis_dir == AxisDirection.Corner)
            ? (m_driver_axis_index == 0 ? m_vm.XEndSize :
               m_driver_axis_index == 2 ? m_vm.ZEndSize : m_vm.YEndSize)
            : GetPrimaryAxisSize();
        }

        // Changes within tol are ignored so that rounding noise cannot make the value flip back
        // and forth on every refresh.
        if (Math.Abs(size_new_previw - prev_size) > tol)
        {
          // Only report to Rhino change if there is enough value difference
          // Rhino does some floating conversion somewhere which makes the grip jump repeatedly one value up an down
          // while displaying same value on grip UI due to frequency of update refreshes. 
          // This way we avoid that and now grip won't feel sticky. 
          SetPrimaryAxisSize(size_new_previw);
        }

        UpdateGripLocation();
        m_vm.Document.Views.Redraw();
        // This resets the get timeout so a long drag does not end the active command.
        m_vm.Document.TimeoutActiveGet();
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        // The segment latch is cleared so the next drag picks its frame again from the current
        // state.
        m_is_dragging = false;
        m_latched_seg = false;
        m_latched_seg_index = -1;
        m_latched_seg_transform = Transform.Identity;
        m_is_mouse_over = base.IsMouseOver(mouse);
        UpdateGripLocation();
        m_vm.Document.Views.Redraw();
        base.OnMouseUp(mouse);
      }

      protected override bool IsMouseOver(MouseState mouse)
      {
        bool over = base.IsMouseOver(mouse);
        if (over != m_is_mouse_over)
        {
          m_is_mouse_over = over;
          m_vm.Document.Views.Redraw();
        }
        return over;
      }

      protected override void OnDraw(Rhino.Display.DrawEventArgs args)
      {
        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
          return;

        // Always show grip, but only draw dotted line when hovered or dragging
        if (!m_is_mouse_over && !m_is_dragging)
        {
          base.OnDraw(args);
          return;
        }

        // Units follow the active space, so the label shows paper units in page layouts and model
        // units otherwise.
        var units = Localization.UnitSystemName(m_vm.Document.ActiveSpace == ActiveSpace.PageSpace ? m_vm.Document.PageUnitSystem : m_vm.Document.ModelUnitSystem, false, false, true);
        string Fmt(double n) => Math.Round(n, 3).ToString(CultureInfo.InvariantCulture) + " " + units;
        args.Display.DrawDottedLine(m_draw_anchor, GripLocation, GripColor);
        args.Display.DrawPoint(m_draw_anchor, PointStyle.RoundActivePoint, m_is_mouse_over ? GripRadius + 1 : GripRadius, GripColor);

        // Draw dimensions text
        GetXyzSizes(out var x, out var y, out var z);
        var textX = string.Format(Localization.LocalizeString("X: {0}", 2722), Fmt(x));
        var textY = string.Format(Localization.LocalizeString("Y: {0}", 2723), Fmt(y));
        var textZ = string.Format(Localization.LocalizeString("Z: {0}", 3364), Fmt(z));
        var text = $"{textX}\n{textY}\n{textZ}";

        // Draw with an offset so that the text is not covered by grip
        var viewport = args.Display.Viewport;
        var pt = GripLocation;

        if (viewport.GetWorldToScreenScale(pt, out double pixelsPerWorld) && pixelsPerWorld > 0)
        {
          // 50 pixels is converted into world units at the grip's depth, so the label offset stays
          // constant on screen at any zoom.
          double worldOffset = 50.0 / pixelsPerWorld; 
          pt -= viewport.CameraX * worldOffset; 
          pt += viewport.CameraY * worldOffset; 
        }

        var color = Color.FromArgb(50, 50, 50);
        args.Display.DrawDot(pt, text, color, Color.White);

        base.OnDraw(args);
      }

      private bool TryGetTransformByIndex(int idx, out Transform tf)
      {
        tf = Transform.Identity;
        var list = m_vm.GripTransforms;
        if (list == null || idx < 0 || idx >= list.Count)
          return false;

        tf = list[idx];
        return tf.IsValid;
      }

      // Placement frame at the END (max param) of the copies' domain.
      // With "Repeat config for all copies" this is the one frame shared by every copy.
      private bool TryGetFirstSegmentEndTransform(out Transform tf)
      {
        tf = Transform.Identity;

        if (m_vm == null || m_vm.TargetCurve == null || !m_vm.TargetCurve.IsValid)
          return false;

        var p = m_vm.Parameters;
        if (p == null)
          return false;

        // The larger of the two locations is used, so swapping start and end still gives the end
        // frame. It is clamped to the curve domain.
        double tEnd = Math.Max(p.StartLocation, p.EndLocation);
        var baseDomain = m_vm.TargetCurve.Domain;
        if (tEnd < baseDomain.T0) tEnd = baseDomain.T0;
        if (tEnd > baseDomain.T1) tEnd = baseDomain.T1;

        return ArrayCurveAdvanced.TryGetPlacementFrame(m_vm.TargetCurve, tEnd, p, out tf);
      }

      private bool TryFindLatchedTransform(out Transform tf)
      {
        tf = Transform.Identity;

        var transforms = m_vm.GripTransforms;
        var baseCurve = m_vm?.TargetCurve;

        if (transforms == null || transforms.Count == 0 || baseCurve == null || !baseCurve.IsValid)
          return false;

        // If m_latched_seg_t was never set to a valid number, no latch is possible.
        if (!Rhino.RhinoMath.IsValidDouble(m_latched_seg_t))
          return false;

        double bestDist = double.PositiveInfinity;
        int bestIdx = -1;

        // Compare the transforms in each grip (segment baseline on current object) to our latched 't' on the base curve.
        // This allows to latch by 't' and allows the grips to remain on their position laying on the curve despite the changes to grip.
        for (int i = 0; i < transforms.Count; i++)
        {
          var xfo = transforms[i];
          if (!xfo.IsValid)
            continue;

          // The translation column of the transform is the origin of the grip frame.
          var gripPt = new Point3d(xfo.M03, xfo.M13, xfo.M23);

          if (!baseCurve.ClosestPoint(gripPt, out double t_on_base))
            continue;

          var d = Math.Abs(t_on_base - m_latched_seg_t);
          if (d < bestDist)
          {
            bestDist = d;
            bestIdx = i;
          }
        }

        if (bestIdx < 0)
          return false;

        tf = transforms[bestIdx];
        return tf.IsValid;
      }
      private bool TryGetSegmentEndIndex(out int bestIdx)
      {
        bestIdx = -1;

        var baseCurve = m_vm.TargetCurve;
        var p = m_vm.Parameters;
        var transforms = m_vm.GripTransforms;

        if (baseCurve == null || !baseCurve.IsValid || p == null || transforms == null || transforms.Count == 0)
          return false;

        // Specified domain on base curve (for localized search)
        double t0 = Math.Min(p.StartLocation, p.EndLocation);
        double t1 = Math.Max(p.StartLocation, p.EndLocation);
        var baseDomain = baseCurve.Domain;

        if (t0 < baseDomain.T0) t0 = baseDomain.T0;
        if (t1 > baseDomain.T1) t1 = baseDomain.T1;

        // We dont care about exact number of segments as this also depends one amounts and distances. 
        // So we get segment discontinuities and build *one* local window over the first segment.
        var breaks = new List<double>(8);
        // The break tolerance scales with the domain length, with ZeroTolerance as its floor. This
        // keeps it meaningful for both short and long parameter ranges.
        double eps = Math.Max(Rhino.RhinoMath.ZeroTolerance, 1e-12 * Math.Abs(baseDomain.Length));

        double cur = t0;
        breaks.Add(cur);

        while (baseCurve.GetNextDiscontinuity(Continuity.G1_continuous, cur, t1, out double dis))
        {
          if (dis - breaks[breaks.Count - 1] > eps)
            breaks.Add(dis);
          // The search moves just past each discontinuity so that GetNextDiscontinuity does not
          // return the same one again.
          cur = dis + eps;
          if (cur >= t1 - eps)
            break;
        }

        if (t1 - breaks[breaks.Count - 1] > eps)
          breaks.Add(t1);

        if (breaks.Count == 0)
          return false;

        double seg0Start = breaks[0];
        // If there is only one break, the first segment has zero length at t0.
        double seg0End = (breaks.Count >= 2) ? breaks[1] : breaks[breaks.Count - 1];

        double tEps = 5.0 * eps;                     // numeric slack in t

        var center = m_vm.ObjectPivot;
        double bestT = double.NegativeInfinity;

        for (int i = 0; i < transforms.Count; i++)
        {
          var xfo = transforms[i];
          // An invalid transform is treated as identity, so the pivot itself is tested against the
          // segment.
          if (!xfo.IsValid)
            xfo = Transform.Identity;

          var targetPt = center;
          targetPt.Transform(xfo);

          if (!baseCurve.ClosestPoint(targetPt, out double tHit))
            continue;

          // Ignore anything in front of seg0 (small slack)
          if (tHit + eps < seg0Start)
            continue;

          // Ignore anything past the end of seg0 (small slack)
          if (tHit >= seg0End + tEps)
            continue;

          // The copy with the largest t inside the first segment is kept, which is the end of that
          // segment.
          if (tHit <= bestT) 
            continue;

          bestT = tHit;
          bestIdx = i;
        }

        return bestIdx >= 0;
      }

      /// <summary>
      /// Gets the axis direction enumeration value when size direction handle is dragged
      /// </summary>
      public enum AxisDirection
      {
        PlusY,
        MinusX,
        MinusZ,
        PlusZ,
        Corner
      }
    }

    class VerticalOffsetGrip : DirectionGripUserInterfaceObject
    {
      public IReadOnlyList<GripPopupInput> PopupInputs { get; }

      private readonly Func<double> m_get_offset;
      private readonly Func<Transform> m_get_transform;
      private readonly Action<double> m_set_offset;
      private readonly ArrayCurveAdvancedViewModel m_vm;

      private bool m_is_dragging = false;
      private bool m_is_mouse_over = false;

      // ----------------- Source orientation -----------------------
      // Live display uses the *current* orientation computed via ComputeNormal(sample),
      // so rotating the source object or the orientation object while the dialog is
      // open updates the grip immediately.
      private Transform m_live_xf = Transform.Identity;          // live/current source orientation
      private double m_drag_click_offset = 0;
      private Vector3d m_live_axis = Vector3d.ZAxis;             // live normal (for refresh/hover)
      private Point3d m_live_center = Point3d.Origin;            // live object center (for refresh/hover)
      // GripLocation = sitting place of gumball (center)
      // We need to define the anchor location that is then used for the overlay display dot (no need to recompute)
      private Point3d m_live_grip = Point3d.Origin;
      private Point3d m_live_anchor = Point3d.Unset;

      //-------------- Drag time -----------------------
      private Vector3d m_drag_axis = Vector3d.ZAxis;

      // Current constraint line: from drag start and then every refresh
      // used during OnDrag to keep correct offset from mouse
      private Line m_drag_constraint = Line.Unset;
      private Point3d m_drag_anchor = Point3d.Unset;             // Bottom/Middle/Top anchor at drag start
      private Point3d m_drag_grip = Point3d.Origin;              // anchored + (axis * currentOffsetWorld)
      private double m_drag_world_per_value = 1.0;

      readonly double m_shift_increment = 0.1;

      public VerticalOffsetGrip(
          ArrayCurveAdvancedViewModel vm,
          Color color,
          Func<double> getOffset,
          Action<double> setOffset,
          Func<Transform> getTransform)
          : base(Point3d.Origin, Vector3d.ZAxis)
      {
        OneWay = true;
        GripColor = color;
        GripFillColor = color;
        GripRadius = 2;
        ArrowRadius = 4;
        ArrowShape = GripUserInterfaceObjectShape.Diamond;

        m_vm = vm;
        m_get_offset = getOffset;
        m_set_offset = setOffset;
        m_get_transform = getTransform;

        PopupInputs = new[]
        {
          new GripPopupInput(null, (NumericUpDownWithUnitParsing n) =>
          {
            n.DecimalPlaces = 3;
            n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.OffsetN);
          })
        };

        UpdateGripLocation();
      }

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
        base.OnMouseDoubleClick(mouse);
      }

      // Normal for a point on the source: with an orientation object use its normal,
      // otherwise the target curve's perpendicular frame; fall back to world Z.
      static Vector3d ComputeNormal(ArrayCurveAdvancedViewModel vm, Point3d sample)
      {
        // An orientation object takes precedence over the curve frame. Its normal is unitized and
        // falls back to world Z.
        if (vm.EffectiveOrientationObjectId != Guid.Empty)
        {
          var n = vm.GetOrientationNormal(sample);
          if (!n.Unitize())
            n = Vector3d.ZAxis;
          if (vm.FlipOrientation)
            n = -n;
          return n;
        }

        if (vm.TargetCurve != null && vm.TargetCurve.ClosestPoint(sample, out var t))
        {
          if (vm.TargetCurve.PerpendicularFrameAt(t, out var frame))
          {
            // The Y axis of the curve's perpendicular frame at the closest point serves as the
            // normal.
            var n = frame.YAxis;
            if (!n.Unitize())
              n = Vector3d.ZAxis;
            if (vm.FlipOrientation)
              n = -n;
            return n;
          }
        }

        return Vector3d.ZAxis;
      }

      double GetBaseAlignmentShift()
      {
        // Original alignment keeps the pivot where it is, so no shift is applied.
        if (m_vm.Parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace)
          return 0d;

        // Uses the live Conduit's stored bbox.
        if (!m_vm.Conduit.ObjectBoundingBox.IsValid)
          return 0d;

        double zMin = m_vm.Conduit.ObjectBoundingBox.Min.Z;
        double zMax = m_vm.Conduit.ObjectBoundingBox.Max.Z;
        double halfHeight = 0.5 * (zMax - zMin);

        switch (m_vm.Parameters.VerticalAlignment)
        {
          case ArrayCurveVerticalAlignmentMode.Bottom:
            // This half-height is in unscaled object units. Callers multiply it by the local Z
            // scale.
            return halfHeight;

          case ArrayCurveVerticalAlignmentMode.Top:
            return -halfHeight;

          default:
            return 0d;
        }
      }

      static double GetLocalScaleZ(Transform xf)
      {
        if (!xf.IsValid)
          return 1.0;

        // The length of the third column gives the scale the frame applies along local Z.
        var z = new Vector3d(xf.M02, xf.M12, xf.M22);
        return z.Length;
      }

      double WorldPerOffsetValue(double zScale)
      {
        if (!m_vm.Parameters.OffsetsAsPercentage)
          return 1.0;

        var bbox = m_vm.Conduit.ObjectBoundingBox;
        double baseHeight = bbox.IsValid ? Math.Abs(bbox.Max.Z - bbox.Min.Z) : 0.0;
        // In percentage mode, 1 unit of offset equals 1% of the scaled object height. Example:
        // height 20 with zScale 2 gives 0.4 world units per unit. A zero height falls back to 1.
        double worldPerPercent = zScale * baseHeight / 100.0;
        return Math.Abs(worldPerPercent) > Rhino.RhinoMath.ZeroTolerance
          ? worldPerPercent
          : 1.0;
      }

      // This one simply computes live anchor and grip location (based on offset axis)
      // Added separate function to not invoke the mouse controls and use intended elements only
      // It is only called if item is not being dragged so it cannot interfere. 
      public void UpdateGripLocation()
      {
        // During a drag the frozen drag frame is in charge, and live refresh must not move the
        // grip.
        if (m_is_dragging) return;
        m_live_xf = m_get_transform();
        if (!m_live_xf.IsValid) m_live_xf = Transform.Identity;
        m_live_center = m_vm.ObjectPivot; m_live_center.Transform(m_live_xf);
        m_live_axis = ComputeNormal(m_vm, m_live_center);

        double zScale = GetLocalScaleZ(m_live_xf);
        double alignShift = GetBaseAlignmentShift() * zScale;
        double offsetWorld = m_get_offset() * WorldPerOffsetValue(zScale);
        // The anchor is moved back by the alignment shift and the current offset, so the grip sits
        // at anchor plus offset, which is the center minus the alignment shift.
        m_live_anchor = m_live_center - (m_live_axis * (alignShift + offsetWorld));
        m_live_grip = m_live_anchor + (m_live_axis * offsetWorld);

        // Live line for display when not dragging
        var liveLine = new Line(m_live_grip - m_live_axis * 10000.0, m_live_grip + m_live_axis * 10000.0);
        Constrain(liveLine);

        // Keep the visible gumball centered on the live normal during hover/re-layout.
        GripLocation = m_live_grip;
        GripDirection = m_live_axis;
      }

      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        // ---------- DRAG START (freeze frame + constraint construction) ---------------------
        if (!m_is_dragging)
        {
          m_is_dragging = true;
          // The transform, axis and scale are frozen at drag start. Later updates during the drag
          // then do not change the mapping from mouse to offset.
          var xf0 = m_get_transform(); if (!xf0.IsValid) xf0 = Transform.Identity;

          var center0 = m_vm.ObjectPivot; center0.Transform(xf0);
          m_drag_axis = ComputeNormal(m_vm, center0);

          double zScale = GetLocalScaleZ(xf0);
          double alignShift = GetBaseAlignmentShift() * zScale;
          m_drag_world_per_value = WorldPerOffsetValue(zScale);
          double offsetWorld = m_get_offset() * m_drag_world_per_value;
          m_drag_anchor = center0 - (m_drag_axis * (alignShift + offsetWorld));
          m_drag_grip = m_drag_anchor + (m_drag_axis * offsetWorld);

          // Constrain the gumball on the normal axis for the whole drag.
          m_drag_constraint = new Line(
              m_drag_grip - m_drag_axis * 10000.0,
              m_drag_grip + m_drag_axis * 10000.0);
          Constrain(m_drag_constraint);

          GripLocation = m_drag_grip;
          GripDirection = m_drag_axis;

          // Remember the initial mouse→offset mapping so the drag doesn't jump.
          var sCloseN = m_drag_constraint.ClosestPoint(newLocation, true);
          double sOnAxisN = (sCloseN - m_drag_anchor) * m_drag_axis;
          // The click position relative to the current offset is recorded so the first drag frame
          // keeps the offset unchanged.
          m_drag_click_offset = sOnAxisN - offsetWorld;
        }

        var close = m_drag_constraint.ClosestPoint(newLocation, true);
        double sOnAxis = (close - m_drag_anchor) * m_drag_axis;
        // Dividing by the world-per-value factor converts world travel back into the stored offset
        // units, which are percent in percentage mode.
        double offsetNew = (sOnAxis - m_drag_click_offset) / m_drag_world_per_value;

        // Apply the configured shift increment.
        if ((Keyboard.Modifiers & Keys.Shift) != 0 && m_shift_increment > Rhino.RhinoMath.ZeroTolerance)
        {
          offsetNew = Math.Round(offsetNew / m_shift_increment) * m_shift_increment;
        }

        m_set_offset(offsetNew);

        // Update visual immediately
        m_drag_grip = m_drag_anchor + (m_drag_axis * (offsetNew * m_drag_world_per_value));
        GripLocation = m_drag_grip;
        GripDirection = m_drag_axis;

        m_vm.Document.TimeoutActiveGet();
      }

      // Mouse release
      protected override void OnMouseUp(MouseState mouse)
      {
        m_is_dragging = false;
        UpdateGripLocation();
        base.OnMouseUp(mouse);
      }

      protected override void OnMouseEnter(MouseState mouse)
      {
        m_is_mouse_over = true;
        base.OnMouseEnter(mouse);
      }

      protected override void OnMouseLeave(MouseState mouse)
      {
        m_is_mouse_over = false;
        base.OnMouseLeave(mouse);
      }

      protected override void OnDraw(Rhino.Display.DrawEventArgs args)
      {
        string Fmt(double i) => Math.Round(i, 3).ToString(CultureInfo.InvariantCulture);

        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0) return;

        // Show the normal-axis gumball whenever we have instances; the dotted
        // anchor line and value text are only added while hovering or dragging,
        // so the resting state stays clean.
        if (!m_is_mouse_over && !m_is_dragging)
        {
          base.OnDraw(args);
          return;
        }

        var anchor = m_is_dragging ? m_drag_anchor : m_live_anchor;
        var gripLoc = GripLocation;

        args.Display.DrawDottedLine(gripLoc, anchor, GripColor);
        args.Display.DrawPoint(anchor, PointStyle.RoundActivePoint, m_is_mouse_over ? GripRadius + 1 : GripRadius, GripColor);

        // ---------- Draw value text next to the gizmo ----------
        string offsetText = m_vm.Parameters.OffsetsAsPercentage
          ? string.Format(Localization.LocalizeString("Offset N: {0}%", 3713), Fmt(m_get_offset()))
          : string.Format(Localization.LocalizeString("Offset N: {0}", 3372), Fmt(m_get_offset()));
        var viewport = args.Display.Viewport;
        var pt = gripLoc;

        if (viewport.GetWorldToScreenScale(pt, out double pixelsPerWorld) && pixelsPerWorld > 0)
        {
          double worldOffset = 80.0 / pixelsPerWorld;
          pt += viewport.CameraY * worldOffset;
        }

        var textCol = Color.FromArgb(50, 50, 50);
        args.Display.DrawDot(pt, offsetText, textCol, Color.White);

        base.OnDraw(args);
      }
    }

    sealed partial class MidSizeGrip : DirectionGripUserInterfaceObject
    {
      /// <summary>
      /// This is the smallest size a drag may produce, and it matches the clamp used in OnDrag.
      /// </summary>
      private const double MinHalfWidth = 0.05;

      public AxisDirection CurrentMode => m_axis_dir;

      private bool m_has_valid_mid = false;
      private readonly Func<double> m_get_size;
      private readonly Action<double> m_set_size;
      private readonly ArrayCurveAdvancedViewModel m_vm;
      private readonly AxisDirection m_axis_dir;
      private bool m_is_dragging = false;
      private bool m_is_mouse_over = false;
      private double m_drag_ratio;
      private double m_drag_gap_half;
      private int m_driver_axis_index = 1;

      // runtime anchor + frame
      private Point3d m_live_anchor = Point3d.Origin;
      private Vector3d m_live_axis = Vector3d.YAxis;
      private Line m_live_axis_line = Line.Unset;
      private Transform m_drag_frame = Transform.Identity;
      private Point3d m_drag_anchor = Point3d.Origin;
      private Vector3d m_drag_axis = Vector3d.YAxis;
      private double m_drag_offset;
      private Line m_drag_axis_line = Line.Unset;

      // drag-time snapshots + constraint lines (per axis/corner)
      private Point3d m_drag_anchor_frozen = Point3d.Origin;
      private Vector3d m_drag_axis_frozen = Vector3d.YAxis;
      private Transform m_drag_frame_frozen = Transform.Identity;
      private Line m_drag_axis_line_frozen = Line.Unset;

      // width axis for cube defintion
      Vector3d m_width_axis = Vector3d.YAxis;

      readonly double m_shift_increment = 0.1;

      // drawing
      private Point3d m_draw_center = Point3d.Origin;
      private Point3d m_draw_opposite = Point3d.Origin;

      public MidSizeGrip(ArrayCurveAdvancedViewModel vm, Color color,
          Func<double> getSize, Action<double> setSize,
          Func<Transform> getTransform,
          AxisDirection axisDir = AxisDirection.PlusY)
          : base(Point3d.Origin, Vector3d.YAxis)
      {
        ArrowShape = GripUserInterfaceObjectShape.Arrow;
        ArrowRadius = 4;
        GripRadius = 2;
        OneWay = true;
        GripColor = color;
        GripFillColor = color;

        m_vm = vm;
        m_get_size = getSize;
        m_set_size = setSize;
        m_axis_dir = axisDir;

        UpdateGripLocation();
      }

      // Quick numeric popup on double-click - sets this handle's exact value.
      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, BuildPopupInputs());
        base.OnMouseDoubleClick(mouse);
      }

      // Each handle type maps the typed number onto the same setter the drag uses, so
      // its delta / sign conventions show up directly. A single-axis grip takes one
      // number; the diagonal takes two.
      static GripPopupInput SizeInput(string label, Action<NumericUpDownWithUnitParsing> bind) =>
        new GripPopupInput(label, (NumericUpDownWithUnitParsing n) =>
        {
          // A small positive minimum keeps typed sizes above zero.
          n.MinValue = 1e-5;
          n.DecimalPlaces = 3;
          bind(n);
        });
    }
    #endregion
  }
}
