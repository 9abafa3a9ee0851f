/*
 * Three nested grip classes let the user edit array parameters by dragging in the viewport.
 * MidSizeGrip changes one size, or a diagonal Y/Z size, along a line through the instance
 * midpoint. RotationGrip moves on a circle around the object's transformed bounding-box center and
 * writes the angle in degrees. SpacingGrip sets up a double-click value popup and measures the
 * transformed object along the curve tangent. In each grip, the first OnDrag call after mouse-down
 * records the start state, UpdateGripLocation does nothing while a drag is active, and OnMouseUp
 * clears the drag flag before placing the grip again.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.ArrayCurveAdvanced
{
  public partial class ArrayCurveAdvancedViewModel : ViewModel
  {
    private sealed partial class MidSizeGrip : DirectionGripUserInterfaceObject
    {
      /// <summary>
      /// Corner selects the diagonal path in UpdateGripLocation and OnDrag, which combines the Y
      /// and Z widths. Every other value uses the single-axis path, which is driven by m_get_size
      /// and m_live_axis.
      /// </summary>
      public enum AxisDirection
      {
        PlusY = 0,
        MinusX = 1,
        PlusZ = 2,
        Corner = 3,
      }

      /// <summary>
      /// Places the grip from the live midpoint frame. It leaves the previous placement untouched
      /// when there are no grip transforms or a drag is active. When the instance chain is invalid
      /// it only clears m_has_valid_mid, and OnDraw then draws nothing.
      /// </summary>
      public void UpdateGripLocation()
      {
        if (m_vm == null || m_vm.GripTransforms == null)
        {
          return;
        }

        // During a drag, OnDrag owns GripLocation and the frozen frame, so recomputing here would
        // pull the grip away from the cursor.
        if (m_is_dragging)
        {
          return;
        }

        Transform xform;
        bool has_gap;
        Point3d gap_edge_east;
        Point3d gap_edge_west;
        bool has_valid_chain;
        // Only the success flag is used here; the midpoint, axis and direction outputs are
        // discarded.
        has_valid_chain = ComputeInstanceMid(
          out Point3d unused_mid,
          out Vector3d unused_instance_axis,
          out Vector3d unused_grip_dir);
        m_has_valid_mid = has_valid_chain;

        if (!m_has_valid_mid)
        {
          return;
        }

        ComputeFrameAtMid(
          out m_live_anchor,
          out m_live_axis,
          out xform,
          out m_live_axis_line,
          out has_gap,
          out gap_edge_east,
          out gap_edge_west);

        m_draw_center = m_live_anchor;

        if (m_axis_dir == AxisDirection.Corner)
        {
          // Clamping each half width to MinHalfWidth keeps the diagonal from collapsing when a
          // size is zero.
          double half_width_y = Math.Max(m_vm.YMidSize * 0.5, MinHalfWidth);
          double half_width_z = Math.Max(m_vm.ZMidSize * 0.5, MinHalfWidth);
          Vector3d width_dir_y = YDir(xform);
          Vector3d width_dir_z = ZDir(xform);
          Vector3d diagonal_axis;
          double diagonal_raw_norm;
          double gap_half;
          // Example: YMidSize 4 and ZMidSize 2 give half widths 2 and 1, so the diagonal is 2·Y +
          // 1·Z. If those two directions are perpendicular unit vectors, its raw length is √5 ≈
          // 2.236.
          diagonal_axis = width_dir_y * half_width_y + width_dir_z * half_width_z;
          diagonal_raw_norm = diagonal_axis.Length;
          // A zero-length diagonal cannot be unitized, so the Y width direction is used instead.
          if (!diagonal_axis.Unitize())
          {
            diagonal_axis = width_dir_y;
          }

          // The grip starts beyond half the gap measured along the axis it moves on, so the size
          // handle sits outside any gap around the midpoint.
          gap_half = has_gap
            ? GapHalf(gap_edge_east, gap_edge_west, diagonal_axis)
            : 0.0;

          m_width_axis = diagonal_axis;
          // In Corner mode the constraint becomes a segment from the anchor along the diagonal,
          // replacing the line that ComputeFrameAtMid produced.
          m_live_axis_line = new Line(
            m_live_anchor,
            m_live_anchor + m_width_axis * 10000.0);
          // The clamp keeps the grip at least MinHalfWidth past the gap even if the raw diagonal
          // length is smaller.
          double grip_extent = gap_half + diagonal_raw_norm;
          double diagonal_min_extent = gap_half + MinHalfWidth;
          if (grip_extent < diagonal_min_extent)
          {
            grip_extent = diagonal_min_extent;
          }

          // The opposite point is the grip mirrored through the anchor. OnDraw uses it for the
          // dotted line and the second circle.
          m_draw_opposite = m_live_anchor - m_width_axis * grip_extent;
          GripLocation = m_live_anchor + m_width_axis * grip_extent;
          GripDirection = m_width_axis;
        }
        else
        {
          m_width_axis = m_live_axis;
          // m_get_size returns a full size, so it is halved. Example: size 6 with a gap half of
          // 1.5 puts the grip 1.5 + 3 = 4.5 units from the anchor.
          double axis_size = Math.Max(m_get_size() * 0.5, MinHalfWidth);

          double gap_half;
          gap_half = has_gap
            ? GapHalf(gap_edge_east, gap_edge_west, m_width_axis)
            : 0.0;

          double grip_extent = gap_half + axis_size;
          double collapsed_min_extent = gap_half + MinHalfWidth;
          if (grip_extent < collapsed_min_extent)
          {
            grip_extent = collapsed_min_extent;
          }

          m_draw_opposite = m_live_anchor - m_width_axis * grip_extent;
          GripLocation = m_live_anchor + m_width_axis * grip_extent;
          GripDirection = m_width_axis;
        }

        // The grip is constrained to m_live_axis_line, which in Corner mode has just been replaced
        // by the diagonal segment.
        Constrain(m_live_axis_line);
      }

      /// <summary>
      /// Converts the cursor's position along a frozen line into a new size. On the single-axis
      /// path the size is twice the extent beyond the gap. In Corner mode the size of the largest
      /// axis is the extent times a ratio fixed at drag start.
      /// </summary>
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        bool is_snapping = (Keyboard.Modifiers & Keys.Shift) != 0;
        // Sizes closer than this to the current one are not written back, which avoids a write on
        // every tiny mouse move.
        double instance_xy_tol = Math.Max(RhinoMath.ZeroTolerance, 1e-6);
        // This block runs once per drag, because m_is_dragging stays true until OnMouseUp.
        if (!m_is_dragging)
        {
          bool has_valid_chain;
          has_valid_chain = ComputeInstanceMid(
            out Point3d unused_mid,
            out Vector3d unused_axis,
            out Vector3d unused_grip_dir);

          // If the chain is invalid the drag does not begin, and the next move tries again.
          if (!has_valid_chain)
          {
            return;
          }

          m_is_dragging = true;
          bool drag_has_gap;
          Point3d drag_gap_east;
          Point3d drag_gap_west;
          ComputeFrameAtMid(
            out m_drag_anchor,
            out m_drag_axis,
            out m_drag_frame,
            out m_drag_axis_line,
            out drag_has_gap,
            out drag_gap_east,
            out drag_gap_west);

          if (!m_drag_axis.Unitize())
          {
            m_drag_axis = Vector3d.YAxis;
          }

          if (m_axis_dir == AxisDirection.Corner)
          {
            double scale_x;
            double scale_y;
            double scale_z;
            // Corner drags read the three XYZ sizes rather than YMidSize and ZMidSize, because the
            // ratio below needs all three.
            GetXyzSizes(out scale_x, out scale_y, out scale_z);
            double drag_half_width_y = Math.Max(scale_y * 0.5, MinHalfWidth);
            double drag_half_width_z = Math.Max(scale_z * 0.5, MinHalfWidth);
            Vector3d width_dir_y = YDir(m_drag_frame);
            Vector3d width_dir_z = ZDir(m_drag_frame);
            Vector3d diagonal_axis;
            double diagonal_raw_norm;
            diagonal_axis = width_dir_y * drag_half_width_y +
              width_dir_z * drag_half_width_z;
            diagonal_raw_norm = diagonal_axis.Length;
            if (!diagonal_axis.Unitize())
            {
              diagonal_axis = width_dir_y;
            }

            m_drag_axis = diagonal_axis;
            if (!m_drag_axis.Unitize())
            {
              m_drag_axis = Vector3d.YAxis;
            }

            // The driver axis is the largest size; ties favour Y, then X. The ratio maps the
            // diagonal extent to that size. Example: sizes 2, 4 and 2 with perpendicular unit
            // widths give a norm of √5 ≈ 2.236 and a ratio of 4 / 2.236 ≈ 1.789. An unmoved grip
            // therefore still yields 4.
            if (scale_y >= scale_x && scale_y >= scale_z)
            {
              m_driver_axis_index = 1;
              m_drag_ratio = diagonal_raw_norm > RhinoMath.ZeroTolerance
                ? scale_y / diagonal_raw_norm
                : 1.0;
            }
            else if (scale_x >= scale_z)
            {
              m_driver_axis_index = 0;
              m_drag_ratio = diagonal_raw_norm > RhinoMath.ZeroTolerance
                ? scale_x / diagonal_raw_norm
                : 1.0;
            }
            else
            {
              m_driver_axis_index = 2;
              m_drag_ratio = diagonal_raw_norm > RhinoMath.ZeroTolerance
                ? scale_z / diagonal_raw_norm
                : 1.0;
            }

            // A ratio near zero would collapse every new size to zero, so it falls back to 1.
            if (m_drag_ratio < RhinoMath.ZeroTolerance)
            {
              m_drag_ratio = 1.0;
            }

            m_drag_ratio = Math.Abs(m_drag_ratio);
          }

          // The gap is measured along the final drag axis, which in Corner mode is the diagonal.
          m_drag_gap_half = drag_has_gap
            ? GapHalf(drag_gap_east, drag_gap_west, m_drag_axis)
            : 0.0;

          // The frozen copies keep the whole drag on one line, even though the live frame is
          // rebuilt as the sizes change.
          m_drag_anchor_frozen = m_drag_anchor;
          m_drag_axis_frozen = m_drag_axis;
          if (!m_drag_axis_frozen.Unitize())
          {
            m_drag_axis_frozen = Vector3d.YAxis;
          }

          m_drag_frame_frozen = m_drag_frame;
          m_drag_axis_line_frozen = new Line(
            m_drag_anchor_frozen,
            m_drag_anchor_frozen + m_drag_axis_frozen * 10000.0);

          Constrain(m_drag_axis_line_frozen);
          double drag_start_projection_raw;
          // This is the grip's current distance along the frozen axis; a grip behind the anchor
          // counts as zero.
          drag_start_projection_raw = (GripLocation - m_drag_anchor_frozen) *
            m_drag_axis_frozen;
          if (drag_start_projection_raw < 0.0)
          {
            drag_start_projection_raw = 0.0;
          }

          double grip_projection_drag_start;
          // The offset between the cursor's hit point and the grip stops the first move from
          // jumping. Example: grip at 3 and cursor hit at 3.4 give an offset of 0.4, so a later
          // hit at 4.4 reads as 4.
          grip_projection_drag_start =
            (m_drag_axis_line_frozen.ClosestPoint(newLocation, true) -
              m_drag_anchor_frozen) *
            m_drag_axis_frozen;
          m_drag_offset = grip_projection_drag_start - drag_start_projection_raw;
        }

        Point3d new_grip_location_part2;
        new_grip_location_part2 =
          m_drag_axis_line_frozen.ClosestPoint(newLocation, true);

        double projection_raw;
        projection_raw =
          (new_grip_location_part2 - m_drag_anchor_frozen) * m_drag_axis_frozen -
          m_drag_offset;

        double minimum_projection;
        // The grip may not come closer than MinHalfWidth beyond the gap edge.
        minimum_projection = m_drag_gap_half + MinHalfWidth;

        if (projection_raw < minimum_projection)
        {
          projection_raw = minimum_projection;
        }

        double axis_extent_after_gap;
        axis_extent_after_gap = projection_raw - m_drag_gap_half;
        if (axis_extent_after_gap < MinHalfWidth)
        {
          axis_extent_after_gap = MinHalfWidth;
        }

        double new_size;
        new_size = 0.0;
        // Example: a projection of 4.5 with a gap half of 1.5 gives an extent of 3, which becomes
        // a size of 6 on the single-axis path.
        if (m_axis_dir == AxisDirection.Corner)
        {
          new_size = axis_extent_after_gap * m_drag_ratio;
        }
        else
        {
          new_size = axis_extent_after_gap * 2.0;
        }

        if (is_snapping)
        {
          // Snap in units of increment.
          new_size = Math.Round(new_size / m_shift_increment) * m_shift_increment;
          // Pull back to minimum size if snapping to 0
          double snap_min_size = m_axis_dir == AxisDirection.Corner
            ? MinHalfWidth * m_drag_ratio
            : 0.1;

          // Corner mode's minimum is the smallest extent scaled by the ratio; the single-axis path
          // uses 0.1.
          if (new_size < snap_min_size )
          {
            new_size = snap_min_size;
          }

          // The snapped size is converted back into an extent, so the drawn handle matches the
          // stored size.
          if (m_axis_dir == AxisDirection.Corner)
          {
            if (m_drag_ratio < RhinoMath.ZeroTolerance)
            {
              m_drag_ratio = 1.0;
            }

            axis_extent_after_gap = new_size / m_drag_ratio;
          }
          else
          {
            axis_extent_after_gap = new_size * 0.5;
          }

          if (axis_extent_after_gap < MinHalfWidth)
          {
            axis_extent_after_gap = MinHalfWidth;
          }

          projection_raw = m_drag_gap_half + axis_extent_after_gap;
          if (projection_raw < minimum_projection)
          {
            projection_raw = minimum_projection;
          }
        }

        double current_size;
        // The primary axis size is rewritten only when the change exceeds the tolerance.
        current_size = GetPrimaryAxisSize();
        if (Math.Abs(new_size - current_size) > instance_xy_tol)
        {
          SetPrimaryAxisSize(new_size);
        }

        // The drawing is refreshed from the extent, so the handle follows the clamped and snapped
        // value rather than the raw cursor.
        UpdateDrawFromLiveMidWithFrozenAxis(
          axis_extent_after_gap);

        m_vm.Document.Views.Redraw();
        m_vm.Document.TimeoutActiveGet();
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        // The flag must be cleared first, because UpdateGripLocation returns immediately while a
        // drag is active.
        m_is_dragging = false;

        m_is_mouse_over = base.IsMouseOver(mouse);
        UpdateGripLocation();
        m_vm.Document.Views.Redraw();
        base.OnMouseUp(mouse);
      }

      /// <summary>
      /// Redraws only when the hover state changes. Entering hover outside a drag also re-places
      /// the grip, so the highlighted handle reflects the current sizes.
      /// </summary>
      protected override bool IsMouseOver(MouseState mouse)
      {
        bool is_mouse_over;
        is_mouse_over = base.IsMouseOver(mouse);

        if (is_mouse_over != m_is_mouse_over)
        {
          m_is_mouse_over = is_mouse_over;
          if (is_mouse_over && !m_is_dragging)
          {
            UpdateGripLocation();
          }

          m_vm.Document.Views.Redraw();
        }

        return is_mouse_over;
      }

      /// <summary>
      /// With no valid midpoint nothing is drawn. When the grip is neither hovered nor dragged,
      /// only the base grip is drawn. Otherwise it adds the dotted span, both end circles and an
      /// X/Y/Z size label.
      /// </summary>
      protected override void OnDraw(DrawEventArgs args)
      {
        if (!m_has_valid_mid)
        {
          return;
        }

        if (!m_is_mouse_over && !m_is_dragging)
        {
          base.OnDraw(args);
          return;
        }

        Point3d draw_center;
        draw_center = m_draw_center;

        Point3d draw_opposite;
        draw_opposite = m_draw_opposite;

        args.Display.DrawDottedLine(draw_opposite, GripLocation, GripColor);
        args.Display.DrawPoint(draw_opposite, PointStyle.Circle, GripRadius, GripColor);
        float draw_center_radius;
        // The center circle grows by one pixel while hovered.
        draw_center_radius = m_is_mouse_over ? (GripRadius + 1) : GripRadius;
        args.Display.DrawPoint(draw_center, PointStyle.Circle, draw_center_radius, GripColor);

        double len_x;
        double len_y;
        double len_z;
        GetXyzSizes(out len_x, out len_y, out len_z);

        // Rounds to three decimals and formats with the invariant culture, so 2.34567 shows as
        // "2.346" with a point in every locale.
        string Fmt(double o)
        {
          return Math.Round(o, 3).ToString(CultureInfo.InvariantCulture);
        }

        string txt_x;
        txt_x = string.Format(Localization.LocalizeString("X: {0}", 3366), Fmt(len_x));
        string txt_y;
        txt_y = string.Format(Localization.LocalizeString("Y: {0}", 3367), Fmt(len_y));
        string txt_z;
        txt_z = string.Format(Localization.LocalizeString("Z: {0}", 3368), Fmt(len_z));

        string combined;
        combined = txt_x + "\n" + txt_y + "\n" + txt_z;

        Point3d pt_pos;
        pt_pos = GripLocation;
        RhinoViewport vp;
        vp = args.Display.Viewport;
        double wts;
        // Converts a 50-pixel offset to world units with the view scale and moves the label left
        // along CameraX and up along CameraY. Example: 10 pixels per unit gives a 5-unit shift on
        // each axis.
        if (vp.GetWorldToScreenScale(pt_pos, out wts) && wts > 0.0)
        {
          double desired_pixel_offset = 50.0;
          double world_offset = desired_pixel_offset / wts;
          pt_pos -= vp.CameraX * world_offset;
          pt_pos += vp.CameraY * world_offset;
        }

        System.Drawing.Color dot_fill;
        dot_fill = System.Drawing.Color.FromArgb(50, 50, 50);
        args.Display.DrawDot(pt_pos, combined, dot_fill, System.Drawing.Color.White);

        base.OnDraw(args);
      }
    }

    /// <summary>
    /// A grip constrained to a circle in the object's plane. Its angle around the normal, measured
    /// from m_u0 toward m_v0, is read and written in degrees through the supplied delegates.
    /// </summary>
    private class RotationGrip : GripUserInterfaceObject
    {
      public RotationGrip(
        ArrayCurveAdvancedViewModel vm,
        System.Drawing.Color color,
        Func<double> getRotation,
        Action<double> setRotation,
        Func<Transform> getTransform)
        : base(Point3d.Origin)
      {
        m_vm = vm;
        m_get_rotation = getRotation;
        m_set_rotation = setRotation;
        m_get_transform = getTransform;

        GripColor = color;
        GripFillColor = color;
        GripRadius = 4;

        // The popup field allows 0 to 360 in steps of 1 and is bound to RotationDegrees.
        PopupInputs = new GripPopupInput[]
        {
          new GripPopupInput(
            null,
            n =>
            {
              n.MinValue = 0.0;
              n.MaxValue = 360.0;
              n.DecimalPlaces = 0;
              n.MaximumDecimalPlaces = 3;
              n.Increment = 1.0;
              n.BindDataContext(
                c => c.Value,
                (ArrayCurveAdvancedViewModel m) => m.RotationDegrees);
            }),
        };

        UpdateGripLocation();
      }

      public System.Collections.Generic.IReadOnlyList<GripPopupInput> PopupInputs { get; }

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
        base.OnMouseDoubleClick(mouse);
      }

      /// <summary>
      /// Places the anchor at the transformed bounding-box center and builds an orthonormal frame
      /// from BuildObjectPlane. It sizes the circle from the box corners with the current rotation
      /// removed, so the radius does not change as the angle changes. The conduit's object box is
      /// used first, then the preview object's box. If neither is valid, the previous placement
      /// stays.
      /// </summary>
      public void UpdateGripLocation()
      {
        if (m_is_dragging)
        {
          return;
        }

        Transform xform;
        xform = m_get_transform();
        if (!xform.IsValid)
        {
          xform = Transform.Identity;
        }

        BoundingBox obj_bbox;
        obj_bbox = BoundingBox.Unset;
        if (m_vm.Conduit?.ObjectBoundingBox.IsValid == true)
        {
          obj_bbox = m_vm.Conduit.ObjectBoundingBox;
        }
        else if (m_vm.Conduit?.PreviewObject != null
          && m_vm.Conduit.PreviewObject.IsValid)
        {
          obj_bbox = m_vm.Conduit.PreviewObject.GetBoundingBox(true);
        }

        if (!obj_bbox.IsValid)
        {
          return;
        }

        Point3d center;
        center = obj_bbox.Center;
        center.Transform(xform);

        m_anchor = center;
        Plane obj_plane;
        obj_plane = BuildObjectPlane(m_anchor);
        Vector3d axis_raw;
        axis_raw = obj_plane.ZAxis;
        if (!axis_raw.Unitize())
        {
          axis_raw = Vector3d.ZAxis;
        }

        m_axis_n = axis_raw;
        Vector3d u_raw;
        // The start direction is the negated plane Y axis with any component along the normal
        // removed, so it lies in the rotation plane.
        u_raw = -obj_plane.YAxis;
        u_raw -= u_raw * axis_raw * axis_raw;
        if (!u_raw.Unitize())
        {
          Vector3d temp_axis;
          // 0.7071 is cos 45°. An axis whose Z component is smaller is far from world Z, so
          // crossing it with Z gives a well-conditioned perpendicular vector; otherwise X is used.
          temp_axis = Math.Abs(axis_raw.Z) < 0.7071067811865475
            ? Vector3d.ZAxis
            : Vector3d.XAxis;
          u_raw = Vector3d.CrossProduct(axis_raw, temp_axis);
          if (!u_raw.Unitize())
          {
            u_raw = Vector3d.XAxis;
          }
        }

        Vector3d v_raw;
        // Axis × u completes a right-handed frame, so positive angles turn from m_u0 toward m_v0.
        v_raw = Vector3d.CrossProduct(axis_raw, u_raw);
        if (!v_raw.Unitize())
        {
          v_raw = Vector3d.YAxis;
        }

        m_u0 = u_raw;
        m_v0 = v_raw;
        m_plane = new Plane(m_anchor, m_u0, m_v0);

        double angle_rad;
        angle_rad = RhinoMath.ToRadians(m_get_rotation());
        Transform unrotate_xform;
        // The corners are turned back by the current angle so their extents are measured in the
        // unrotated frame.
        unrotate_xform = Transform.Rotation(
          -angle_rad,
          axis_raw,
          m_anchor);

        m_radius = MinRadius;

        Point3d[] corners;
        corners = obj_bbox.GetCorners();
        double min_x;
        min_x = double.PositiveInfinity;
        double max_x;
        max_x = double.NegativeInfinity;
        double min_y;
        min_y = double.PositiveInfinity;
        double max_y;
        max_y = double.NegativeInfinity;

        for (int i = 0; i < corners.Length; i++)
        {
          Point3d pt;
          pt = corners[i];
          pt.Transform(xform);
          pt.Transform(unrotate_xform);

          Vector3d rel;
          rel = pt - m_anchor;
          double px;
          px = rel * m_plane.XAxis;
          double py;
          py = rel * m_plane.YAxis;

          if (px < min_x)
          {
            min_x = px;
          }

          if (px > max_x)
          {
            max_x = px;
          }

          if (py < min_y)
          {
            min_y = py;
          }

          if (py > max_y)
          {
            max_y = py;
          }
        }

        double rx;
        // The radius is the largest absolute extent on either plane axis, never below MinRadius.
        // Example: X from -3 to 1 and Y from -0.5 to 2 give a radius of 3.
        rx = Math.Max(Math.Abs(max_x), Math.Abs(min_x));
        double ry;
        ry = Math.Max(Math.Abs(max_y), Math.Abs(min_y));
        m_radius = Math.Max(MinRadius, Math.Max(rx, ry));

        Vector3d grip_dir;
        grip_dir = m_u0;
        // Angle 0 puts the grip along m_u0 and 90 along m_v0.
        grip_dir.Transform(Transform.Rotation(angle_rad, m_axis_n, Point3d.Origin));
        if (!grip_dir.Unitize())
        {
          grip_dir = m_u0;
        }

        m_circle = new Circle(m_plane, m_radius);
        Constrain(m_circle);
        GripLocation = m_anchor + grip_dir * m_radius;
      }

      /// <summary>
      /// Projects the cursor into the circle's plane and reads its angle with Atan2 in the (m_u0,
      /// m_v0) frame. An offset taken on the first call keeps the grip from jumping. Example:
      /// cursor at 100° with rotation 90 gives an offset of 10, so a later 130° becomes 120.
      /// </summary>
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        Vector3d v_proj;
        v_proj = m_plane.ClosestPoint(newLocation) - m_anchor;
        v_proj -= v_proj * m_axis_n * m_axis_n;
        if (!v_proj.Unitize())
        {
          v_proj = m_u0;
        }

        double new_angle;
        new_angle = RhinoMath.ToDegrees(Math.Atan2(
          v_proj * m_v0,
          v_proj * m_u0));

        if (!m_is_dragging)
        {
          m_is_dragging = true;
          m_drag_start_angle = m_get_rotation();
          m_drag_offset = new_angle - m_drag_start_angle;
        }

        new_angle -= m_drag_offset;
        // C# % keeps the sign, so -30 % 360 is -30, which is then shifted to 330.
        new_angle %= 360.0;
        if (new_angle < 0.0)
        {
          new_angle += 360.0;
        }

        // The snap step comes from AdaptiveAngleStep for this view and radius. Example: step 15
        // turns 97 into 90. Wrapping again turns 360, rounded up from 355, into 0.
        if ((Keyboard.Modifiers & Keys.Shift) != 0)
        {
          double snap_angle_step;
          snap_angle_step = AdaptiveAngleStep(
            mouse.View?.ActiveViewport,
            m_anchor,
            m_radius,
            ArrayCurveAdvancedViewModel.SnapMinPx);
          new_angle = Math.Round(new_angle / snap_angle_step) *
            snap_angle_step;
          new_angle %= 360.0;
          if (new_angle < 0.0)
          {
            new_angle += 360.0;
          }
        }

        // After writing the angle, only GripLocation is moved; the circle and frame stay fixed
        // until OnMouseUp.
        m_set_rotation(new_angle);

        double angle_rad_drag;
        angle_rad_drag = RhinoMath.ToRadians(new_angle);
        Vector3d grip_dir;
        grip_dir = m_u0;
        grip_dir.Transform(Transform.Rotation(
          angle_rad_drag,
          m_axis_n,
          Point3d.Origin));
        if (!grip_dir.Unitize())
        {
          grip_dir = m_u0;
        }

        GripLocation = m_anchor + grip_dir * m_radius;
        m_vm.Document.TimeoutActiveGet();
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        m_is_dragging = false;
        // The drag flag must be cleared first, or UpdateGripLocation would return without
        // rebuilding the circle.
        UpdateGripLocation();

        base.OnMouseUp(mouse);
      }

      protected override bool IsMouseOver(MouseState mouse)
      {
        bool is_over;
        // Hover is tested at the grip point only to trigger a redraw when it changes; the returned
        // value comes from the base test.
        is_over = mouse.IsMouseOver(GripLocation);

        if (is_over != m_is_mouse_over)
        {
          m_is_mouse_over = is_over;
          m_vm.Document.Views.Redraw();
        }

        return base.IsMouseOver(mouse);
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
        {
          return;
        }

        if (m_vm.TargetCurve == null)
        {
          return;
        }

        // The drag start angle is passed along with the current angle and the hover and drag
        // flags.
        DrawRotationProtractor(
          args,
          m_anchor,
          m_axis_n,
          m_u0,
          m_radius,
          m_get_rotation(),
          GripColor,
          m_vm.m_palette.CrosshairColor,
          m_is_mouse_over,
          m_is_dragging,
          m_drag_start_angle,
          GripRadius,
          Localization.LocalizeString("Rotation: {0}", 3373));

        base.OnDraw(args);
      }

      /// <summary>
      /// Builds the plane in three steps. It starts from the curve's perpendicular frame at the
      /// closest point, with plane X as the frame's Z (the tangent), or World XY if that fails. It
      /// then tilts the normal onto the orientation normal when an orientation object is set.
      /// Finally it applies pitch about the plane's Y axis and then roll about its X axis. Each
      /// rotation uses the axes left by the one before, so the order matters.
      /// </summary>
      private Plane BuildObjectPlane(Point3d sample)
      {
        Plane object_plane;
        object_plane = Plane.WorldXY;

        double curve_t;
        Plane curve_frame;
        if (m_vm.TargetCurve != null
          && m_vm.TargetCurve.ClosestPoint(sample, out curve_t)
          && m_vm.TargetCurve.PerpendicularFrameAt(curve_t, out curve_frame))
        {
          object_plane = new Plane(
            curve_frame.Origin,
            curve_frame.ZAxis,
            curve_frame.XAxis);
        }

        if (m_vm.EffectiveOrientationObjectId != Guid.Empty)
        {
          Vector3d orientation_normal;
          orientation_normal = m_vm.GetOrientationNormal(object_plane.Origin);
          if (m_vm.m_parameters.FlipOrientation)
          {
            // FlipOrientation reverses the target normal before alignment.
            orientation_normal = -orientation_normal;
          }

          Vector3d plane_normal;
          plane_normal = object_plane.ZAxis;
          // For exactly opposite normals the cross product is near zero, so the rotation is
          // skipped and the plane is left as is.
          if (plane_normal.IsParallelTo(orientation_normal, RhinoMath.ZeroTolerance) != 1)
          {
            Vector3d rotation_axis;
            rotation_axis = Vector3d.CrossProduct(plane_normal, orientation_normal);
            if (rotation_axis.IsValid && rotation_axis.Length > RhinoMath.ZeroTolerance)
            {
              double rotation_angle;
              rotation_angle = Vector3d.VectorAngle(plane_normal, orientation_normal);
              object_plane.Rotate(rotation_angle, rotation_axis, object_plane.Origin);
            }
          }
        }

        if (Math.Abs(m_vm.m_parameters.PitchDegrees) > RhinoMath.ZeroTolerance)
        {
          object_plane.Rotate(
            RhinoMath.ToRadians(m_vm.m_parameters.PitchDegrees),
            object_plane.YAxis);
        }

        if (Math.Abs(m_vm.m_parameters.RollDegrees) > RhinoMath.ZeroTolerance)
        {
          object_plane.Rotate(
            RhinoMath.ToRadians(m_vm.m_parameters.RollDegrees),
            object_plane.XAxis);
        }

        return object_plane;
      }

      /// <summary>
      /// Keeps the circle visible and grabbable for very small or flat objects.
      /// </summary>
      private const double MinRadius = 0.25;

      private readonly Func<double> m_get_rotation;
      private readonly Func<Transform> m_get_transform;
      private readonly Action<double> m_set_rotation;
      private readonly ArrayCurveAdvancedViewModel m_vm;

      /// <summary>
      /// m_anchor, m_axis_n, m_u0, m_v0, m_plane and m_radius are set by UpdateGripLocation and
      /// reused unchanged by OnDrag and OnDraw.
      /// </summary>
      private Point3d m_anchor;
      private Vector3d m_axis_n;
      private Vector3d m_u0;
      private Vector3d m_v0;
      private Plane m_plane;
      private Circle m_circle;
      private double m_radius;
      private bool m_is_dragging;
      private bool m_is_mouse_over;
      private double m_drag_start_angle;
      /// <summary>
      /// Cursor angle minus rotation at drag start, in degrees.
      /// </summary>
      private double m_drag_offset;
    }

    private partial class SpacingGrip : DirectionGripUserInterfaceObject
    {
      /// <summary>
      /// A one-way arrow grip. Double-clicking it opens a popup whose number field is bound to the
      /// view model's spacing value, limits, increment, decimals and enabled state.
      /// </summary>
      public SpacingGrip(
        ArrayCurveAdvancedViewModel vm,
        System.Drawing.Color color,
        Func<double> getSpacing,
        Action<double> setSpacing,
        Func<Transform> getTransform)
        : base(Point3d.Origin, Vector3d.XAxis)
      {
        GripColor = color;
        GripFillColor = color;
        ArrowRadius = 4;
        GripRadius = 2;
        OneWay = true;
        m_vm = vm;
        m_get_spacing = getSpacing;
        m_set_spacing = setSpacing;
        m_get_transform = getTransform;

        PopupInputs = new GripPopupInput[]
        {
          new GripPopupInput(
            null,
            n =>
            {
              // The full double range is set first; the bindings below then supply the spacing
              // limits from the view model.
              n.MinValue = double.MinValue;
              n.MaxValue = double.MaxValue;
              n.DecimalPlaces = 3;
              n.Increment = 1.0;
              n.BindDataContext(
                c => c.Value,
                (ArrayCurveAdvancedViewModel m) => m.SpacingDisplay);
              n.BindDataContext(
                c => c.MinValue,
                (ArrayCurveAdvancedViewModel m) => m.SpacingMinValue);
              n.BindDataContext(
                c => c.MaxValue,
                (ArrayCurveAdvancedViewModel m) => m.SpacingMaxValue);
              n.BindDataContext(
                c => c.Increment,
                (ArrayCurveAdvancedViewModel m) => m.SpacingIncrement);
              n.BindDataContext(
                c => c.DecimalPlaces,
                (ArrayCurveAdvancedViewModel m) => m.SpacingDecimalPlaces);
              n.BindDataContext(
                c => c.Enabled,
                (ArrayCurveAdvancedViewModel m) => m.SpacingControlEnabled);
            }),
        };

        UpdateGripLocation();
      }

      public System.Collections.Generic.IReadOnlyList<GripPopupInput> PopupInputs { get; }

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
        base.OnMouseDoubleClick(mouse);
      }

      /// <summary>
      /// Finds where the transformed object ends along the curve direction. m_center is the
      /// transformed pivot and m_forward_axis is the curve tangent at the closest point (or at the
      /// domain midpoint), reversed when StartLocation exceeds EndLocation. Without a valid conduit
      /// box, the outputs stay at width 1 with the edge at the center.
      /// </summary>
      private void ComputeFromTransformedBoundingBox(
        out Point3d edgeOnEast,
        out double widthAlongForward,
        out Line axisLineForConstraint)
      {
        Transform xform = m_get_transform();
        if (!xform.IsValid)
        {
          xform = Transform.Identity;
        }

        var centerWorld = m_vm.ObjectPivot;
        centerWorld.Transform(xform);
        m_center = centerWorld;

        double tExperimental;
        if (!m_vm.TargetCurve.ClosestPoint(m_center, out tExperimental))
        {
          tExperimental = m_vm.TargetCurve.Domain.Mid;
        }

        m_forward_axis = m_vm.TargetCurve.TangentAt(tExperimental);
        if (!m_forward_axis.Unitize())
        {
          m_forward_axis = Vector3d.XAxis;
        }

        if (m_vm.StartLocation > m_vm.EndLocation)
        {
          m_forward_axis.Reverse();
        }

        widthAlongForward = 1.0;
        edgeOnEast = m_center;
        axisLineForConstraint = new Line(
          m_center - m_forward_axis,
          m_center + m_forward_axis);

        if (m_vm.Conduit?.ObjectBoundingBox.IsValid != true)
        {
          return;
        }

        // A world-aligned box built from the bounding box and then transformed keeps its corners
        // under rotation, whereas transforming a bounding box would re-align it.
        var axisAlignedBox = new Box(
          Plane.WorldXY,
          m_vm.Conduit.ObjectBoundingBox);
        axisAlignedBox.Transform(xform);

        var objectCorners = axisAlignedBox.GetCorners();
        if (objectCorners == null || objectCorners.Length != 8)
        {
          return;
        }

        double minProj = double.PositiveInfinity;
        double maxProj = double.NegativeInfinity;

        for (int i = 0; i < objectCorners.Length; i++)
        {
          // Example: corner projections from -1.5 to 2.5 give a width of 4 and an east edge 2.5
          // units ahead of the center.
          double proj = (objectCorners[i] - m_center) * m_forward_axis;
          if (proj < minProj)
          {
            minProj = proj;
          }
          if (proj > maxProj)
          {
            maxProj = proj;
          }
        }

        widthAlongForward = maxProj - minProj;
        // A degenerate width falls back to 1.
        if (widthAlongForward <= RhinoMath.ZeroTolerance)
        {
          widthAlongForward = 1.0;
        }

        edgeOnEast = m_center + m_forward_axis * maxProj;
        // The constraint is a 20000-unit segment through the east edge along the forward axis.
        axisLineForConstraint = new Line(
          edgeOnEast - m_forward_axis * 10000.0,
          edgeOnEast + m_forward_axis * 10000.0);
      }

      private readonly Func<double> m_get_spacing;
      private readonly Func<Transform> m_get_transform;
      private readonly Action<double> m_set_spacing;
      private readonly ArrayCurveAdvancedViewModel m_vm;

      private Line m_axis_line;
      /// <summary>
      /// m_center and m_forward_axis are written as side effects of
      /// ComputeFromTransformedBoundingBox.
      /// </summary>
      private Point3d m_center;
      private Point3d m_anchor;
      private double m_first_width;
      private Vector3d m_forward_axis;

      private bool m_is_dragging;
      private bool m_is_mouse_over;
      private bool m_at_min_limit;

      private bool m_last_sent_has_value;
      private double m_last_sent_value;
      private readonly double m_shift_step_percent = 0.05;
      private readonly double m_shift_step_units = 0.1;
      private double m_drag_offset;
    }
  }
}
