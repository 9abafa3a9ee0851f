/*
 * Provides the on-screen grips for the advanced array-along-curve view model. The spacing grip
 * slides along a straight rail tangent to the target curve. The roll and pitch grips ride on
 * circles built from the first object's transform and bounding box. Each grip's UpdateGripLocation
 * rebuilds a cached frame (anchor, axis, width or radius) from the view model whenever no drag is
 * running. The shown OnDrag handlers turn the cursor into a value, send it through a setter
 * delegate and place the grip; OnMouseUp clears the drag flag and rebuilds the frame. The shown
 * OnDraw handlers paint from the cached frame plus the current value.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.FileIO;
using Color = System.Drawing.Color;

namespace Commands.Commands.ArrayCurveAdvanced
{
  public partial class ArrayCurveAdvancedViewModel : ViewModel
  {
    #region SpacingGrip

    private partial class SpacingGrip : DirectionGripUserInterfaceObject
    {
      /// <summary>
      /// Rebuilds the rail and grip position in one of three ways. With rotation spacing it uses
      /// the transformed bounding box; otherwise it uses the view model's BuildGripContext; failing
      /// that, it uses the curve tangent at the pivot's closest point. Each path places the grip at
      /// anchor + axis * spacing in world units, clamped to no more than 0.99 first-object widths
      /// behind the anchor.
      /// </summary>
      public void UpdateGripLocation()
      {
        // Skipped mid-drag so the anchor, width and rail that OnDrag froze are not replaced, which
        // would shift the grip under the cursor.
        if (m_is_dragging)
          return;

        // With no grip transforms or no curve, the grip keeps whatever location it had.
        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
          return;

        if (m_vm.TargetCurve == null)
          return;

        if (m_vm.UseRotationSpacing)
        {
          ComputeFromTransformedBoundingBox(out m_anchor, out m_first_width, out m_axis_line);
          // In spacing mode the stored value is a fraction of the first object's width, so it is
          // scaled to world units: 0.25 with width 8 gives 2 units past the anchor.
          double anchor_spacing = m_vm.SpacingMode ? m_get_spacing() * m_first_width : m_get_spacing();
          const double absolute_minimum_spacing = -0.99;
          // With width 8 the limit is -7.92, so a stored -1.5 ratio (-12 units) is drawn at -7.92.
          double world_min_limit_anchor = absolute_minimum_spacing * m_first_width;
          if (anchor_spacing < world_min_limit_anchor)
          {
            anchor_spacing = world_min_limit_anchor;
          }
          GripLocation = m_anchor + m_forward_axis * (anchor_spacing);
          GripDirection = m_forward_axis;
          Constrain(m_axis_line);
          return;
        }

        // When BuildGripContext succeeds, its five outputs replace every cached frame field before
        // the grip is placed.
        if (m_vm.BuildGripContext(m_get_transform, out Point3d context_center, out Vector3d context_forward_axis, out Line context_axis_line, out Point3d context_anchor, out double context_first_width))
        {
          m_center = context_center;
          m_forward_axis = context_forward_axis;
          m_axis_line = context_axis_line;
          m_anchor = context_anchor;
          m_first_width = context_first_width;
          double anchor_spacing = m_vm.SpacingMode ? m_get_spacing() * m_first_width : m_get_spacing();
          const double absolute_minimum_spacing = -0.99;
          double world_min_limit_anchor = absolute_minimum_spacing * m_first_width;
          if (anchor_spacing < world_min_limit_anchor)
          {
            anchor_spacing = world_min_limit_anchor;
          }
          GripLocation = m_anchor + m_forward_axis * (anchor_spacing);
          GripDirection = m_forward_axis;
          Constrain(m_axis_line);
        }
        else
        {
          // Fallback path, used when BuildGripContext returns false. An invalid transform is
          // treated as identity so the pivot still lands somewhere.
          Transform total_transform = m_get_transform();
          if (!total_transform.IsValid)
          {
            total_transform = Transform.Identity;
          }

          m_center = m_vm.ObjectPivot;
          m_center.Transform(total_transform);

          // If the pivot cannot be projected onto the curve, the method returns and leaves the
          // previous grip location and frame in place.
          if (!m_vm.TargetCurve.ClosestPoint(m_center, out double t))
          {
            return;
          }
          m_forward_axis = m_vm.TargetCurve.TangentAt(t);
          if (!m_forward_axis.Unitize())
            m_forward_axis = Vector3d.XAxis;

          // When StartLocation exceeds EndLocation the tangent is flipped, so positive spacing
          // moves the grip the opposite way along the curve's parameter direction.
          if (m_vm.StartLocation > m_vm.EndLocation)
            m_forward_axis.Reverse();

          m_first_width = m_vm.FirstObjectWidthAlongCurve(m_forward_axis);
          // A zero or near-zero width is replaced by 1 so spacing ratios, the clamp and later
          // divisions by width stay finite.
          if (m_first_width <= RhinoMath.ZeroTolerance) m_first_width = 1.0;

          // The anchor sits half a width ahead of the pivot: width 4 puts it 2 units along the
          // axis, and zero spacing puts the grip exactly there.
          m_anchor = m_center + m_forward_axis * (m_first_width * 0.5);

          double anchor_spacing = m_vm.SpacingMode ? m_get_spacing() * m_first_width : m_get_spacing();

          // Clamp anchor spacing to the lower limit (-0.99 * first_width)
          const double absolute_minimum_spacing = -0.99;
          double world_min_limit_anchor = absolute_minimum_spacing * m_first_width;
          if (anchor_spacing < world_min_limit_anchor)
          {
            anchor_spacing = world_min_limit_anchor;
          }

          GripLocation = m_anchor + m_forward_axis * (anchor_spacing);
          GripDirection = m_forward_axis;

          // The rail runs 10000 units each way from the anchor, matching the line OnDrag builds.
          m_axis_line = new Line(m_anchor - m_forward_axis * 10000, m_anchor + m_forward_axis * 10000);
          Constrain(m_axis_line);
        }
      }

      /// <summary>
      /// The first call of a drag freezes the frame and records the grab offset. Every call then
      /// projects the cursor onto the rail, applies the offset and a latched lower limit,
      /// optionally snaps, sends the value if it changed, and places the grip.
      /// </summary>
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        Curve curve = m_vm.TargetCurve;
        // Without a valid curve the base drag runs unchanged and no spacing is written.
        if (curve == null || !curve.IsValid)
        {
          base.OnDrag(newLocation, mouse);
          return;
        }

        if (!m_is_dragging)
        {
          m_is_dragging = true;
          // Resets the limit latch and the last-sent cache so the first frame of a new drag always
          // sends its value.
          m_at_min_limit = false;

          // Freeze anchor, width, and line for the whole drag: spacing is measured along the
          // first object's own width direction, so these must stay fixed while the spacing changes.
          m_last_sent_has_value = false;
          double t;
          if (m_vm.UseRotationSpacing)
          {
            ComputeFromTransformedBoundingBox(out m_anchor, out m_first_width, out m_axis_line);
            Constrain(m_axis_line);
          }
          else
          {
            Transform total_transform = m_get_transform();
            if (!total_transform.IsValid)
            {
              total_transform = Transform.Identity;
            }

            m_center = m_vm.ObjectPivot;
            m_center.Transform(total_transform);

            // Unlike UpdateGripLocation, a failed projection here falls back to the curve's
            // mid-domain rather than aborting, so a drag always gets a frame.
            if (!m_vm.TargetCurve.ClosestPoint(m_center, out t))
              t = m_vm.TargetCurve.Domain.Mid;
            m_forward_axis = m_vm.TargetCurve.TangentAt(t);
            if (!m_forward_axis.Unitize())
              m_forward_axis = Vector3d.XAxis;
            if (m_vm.StartLocation > m_vm.EndLocation)
              m_forward_axis.Reverse();
            m_first_width = m_vm.FirstObjectWidthAlongCurve(m_forward_axis);
            if (m_first_width <= RhinoMath.ZeroTolerance) m_first_width = 1.0;

            m_anchor = m_center + m_forward_axis * (m_first_width * 0.5);

            // Rail line: 20000 units, same as the GripLocation path.
            m_axis_line = new Line(m_anchor - m_forward_axis * 10000, m_anchor + m_forward_axis * 10000);
            Constrain(m_axis_line);

            // 1:1 with the mouse: an arbitrary grab point on the rail converts to a world
            // distance along the axis, then to a spacing value. In spacing mode that value
            // is a unitless ratio (world distance / first-object width). Capture the offset
            // between the grabbed point and the current spacing value so the first OnDrag
            // frame is the identity transform -- no jump, no snap.
          }

          // The dot product with the unit axis gives the signed distance of the grabbed rail point
          // from the anchor.
          double grabbed_point_width_dist = (m_axis_line.ClosestPoint(newLocation, true) - m_anchor) * m_forward_axis;
          double current_spacing_value = m_vm.SpacingMode ? m_get_spacing() * m_first_width : m_get_spacing();
          m_drag_offset = grabbed_point_width_dist - current_spacing_value;
        }

        // Example: grab at 5 units while spacing is 3 gives offset 2; moving the cursor to 6 then
        // yields 4, so the grip moves exactly with the mouse.
        double projected_width_dist = (m_axis_line.ClosestPoint(newLocation, true) - m_anchor) * m_forward_axis;
        double along_axis_width_dist = projected_width_dist - m_drag_offset;

        double absolute_minimum_spacing = -0.99;
        // Tolerance is 0.2% of the width with a floor of 1e-5. Width 10 gives 0.02 to engage the
        // limit and 0.03 to release it.
        double snap_tolerance = Math.Max(1e-5, 0.002 * m_first_width);
        double high_hysteresis = snap_tolerance * 1.5;

        // Hysteresis latch, with width 10: the value locks to -9.9 once it drops to -9.88 or
        // below. It stays locked until it rises past -9.87, so the grip does not flicker at the
        // boundary.
        if (!m_at_min_limit)
        {
          if (along_axis_width_dist <= absolute_minimum_spacing * m_first_width + snap_tolerance)
          {
            along_axis_width_dist = absolute_minimum_spacing * m_first_width;
            m_at_min_limit = true;
          }
        }
        else
        {
          if (along_axis_width_dist <= absolute_minimum_spacing * m_first_width + high_hysteresis)
          {
            along_axis_width_dist = absolute_minimum_spacing * m_first_width;
          }
          else
          {
            m_at_min_limit = false;
          }
        }


        if (m_vm.SpacingMode)
        {
          // Back to a width ratio: -9.9 over width 10 gives -0.99.
          double new_spacing = along_axis_width_dist / m_first_width;
          if ((Keyboard.Modifiers & Keys.Shift) == Keys.Shift)
          {
            // Shift rounds to the nearest multiple of m_shift_step_percent. This runs after the
            // latch, so the rounded value can fall under the limit, which the next clamp corrects.
            new_spacing = Math.Round(new_spacing / m_shift_step_percent) * m_shift_step_percent;
          }
          if (new_spacing < absolute_minimum_spacing)
          {
            new_spacing = absolute_minimum_spacing;
          }
          // The setter is only called when the value moved by more than 1e-6, so repeated frames
          // at one position send nothing.
          if (!m_last_sent_has_value || Math.Abs(new_spacing - m_last_sent_value) > 1e-6)
          {
            m_set_spacing(new_spacing);
            m_last_sent_value = new_spacing;
            m_last_sent_has_value = true;
          }

          // Set GripLocation/GripDirection directly from the snapped value so
          // cached state matches what gets drawn this frame.
          Point3d l_gl = m_anchor + m_forward_axis * (new_spacing * m_first_width);
          GripLocation = l_gl;
          GripDirection = m_forward_axis;
        }
        else
        {
          double new_spacing = along_axis_width_dist;
          if ((Keyboard.Modifiers & Keys.Shift) == Keys.Shift)
          {
            // Absolute mode snaps in world units to multiples of m_shift_step_units, then clamps
            // to -0.99 widths.
            new_spacing = Math.Round(new_spacing / m_shift_step_units) * m_shift_step_units;
          }
          if (new_spacing < absolute_minimum_spacing * m_first_width)
          {
            new_spacing = absolute_minimum_spacing * m_first_width;
          }
          if (!m_last_sent_has_value || Math.Abs(new_spacing - m_last_sent_value) > 1e-6)
          {
            m_set_spacing(new_spacing);
            m_last_sent_value = new_spacing;
            m_last_sent_has_value = true;
          }

          // The grip is placed from the snapped world distance, so it follows the same value that
          // was sent.
          Point3d l_gl = m_anchor + m_forward_axis * (new_spacing);
          GripLocation = l_gl;
          GripDirection = m_forward_axis;
        }

        m_vm.Document.TimeoutActiveGet();
      }


      protected override void OnMouseUp(MouseState mouse)
      {
        // The drag flag must be cleared before UpdateGripLocation, which returns early while it is
        // set. Clearing the cache and latch here also makes the next drag start fresh.
        m_is_dragging = false;
        m_at_min_limit = false;
        m_last_sent_has_value = false;
        UpdateGripLocation();
        base.OnMouseUp(mouse);
      }

      protected override void OnMouseEnter(MouseState mouse)
      {
        // The hover flag decides whether OnDraw adds the dotted line, label and anchor marker.
        m_is_mouse_over = true;
        base.OnMouseEnter(mouse);
      }

      protected override void OnMouseLeave(MouseState mouse)
      {
        m_is_mouse_over = false;
        base.OnMouseLeave(mouse);
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
          return;

        if (m_vm.TargetCurve == null)
          return;

        // The point is rebuilt from the current spacing with the same clamp as UpdateGripLocation,
        // so the dotted line tracks the committed value even when the spacing is changed
        // elsewhere.
        double current_anchor_spacing = m_vm.SpacingMode ? m_get_spacing() * m_first_width : m_get_spacing();
        double absolute_minimum_spacing = -0.99;
        double world_min_limit_anchor = absolute_minimum_spacing * m_first_width;
        if (current_anchor_spacing < world_min_limit_anchor)
        {
          current_anchor_spacing = world_min_limit_anchor;
        }
        Point3d current_anchor_point = m_anchor + m_forward_axis * (current_anchor_spacing);

        if (m_is_mouse_over || m_is_dragging)
        {
          args.Display.DrawDottedLine(m_anchor, current_anchor_point, GripColor);

          Point3d label_pt;

          // The label sits a fixed 100 pixels along the axis. At 50 pixels per unit that is 2
          // world units; if the scale is unavailable, a fixed 0.4 units is used instead.
          if (args.Display.Viewport.GetWorldToScreenScale(current_anchor_point, out double scale) && scale > 0)
          {
            double desired_pixel_offset = 100.0;
            double offset_dist = desired_pixel_offset / scale;
            Vector3d label_dir = m_forward_axis;
            if (!label_dir.Unitize())
            {
              label_dir = Vector3d.XAxis;
            }
            label_pt = current_anchor_point + label_dir * offset_dist;
          }
          else
          {
            label_pt = current_anchor_point + m_forward_axis * (0.4);
          }

          string label;
          if (m_vm.SpacingMode)
          {
            // Spacing mode shows a percentage rounded to one decimal: a ratio of 0.2573 reads
            // 25.7%.
            label = string.Format(Localization.LocalizeString("Spacing: {0}%", 3374), Math.Round(m_get_spacing() * 100.0, 1));
          }
          else
          {
            // The unit name comes from the page or model unit system depending on the active
            // space. The value is rounded to three decimals and formatted with the invariant
            // culture.
            string unit_name = Localization.UnitSystemName(m_vm.Document.ActiveSpace == ActiveSpace.PageSpace
              ? m_vm.Document.PageUnitSystem
              : m_vm.Document.ModelUnitSystem, false, false, true);
            label = string.Format(Localization.LocalizeString("Spacing: {0} {1}", 772), Math.Round(m_get_spacing(), 3).ToString(CultureInfo.InvariantCulture), unit_name);
          }

          Color text_color = Color.FromArgb(50, 50, 50);
          args.Display.DrawDot(label_pt, label, text_color, Color.White);

          // An X marks the anchor, drawn one unit larger while hovered.
          args.Display.DrawPoint(m_anchor, PointStyle.X,
            m_is_mouse_over ? GripRadius + 1.0f : GripRadius,
            GripColor);
        }

        base.OnDraw(args);
      }
    }

    #endregion

    #region RollGrip

    /// <summary>
    /// Rotation gizmo for roll: a protractor flat against the object, with a
    /// double arrow gripped from its rim. The arrow always points at the
    /// current roll angle.
    /// </summary>
    private class RollGrip : GripUserInterfaceObject
    {
      /// <summary>
      /// Delegates that read the roll value, read the first object's transform and write a new roll
      /// value.
      /// </summary>
      private readonly Func<double> m_get_roll;
      private readonly Func<Transform> m_get_transform;
      private readonly Action<double> m_set_roll;

      // Frame fields are only ever assigned by UpdateGripLocation - never
      // inside the OnDraw call stack, so nothing here changes during paint.
      private readonly ArrayCurveAdvancedViewModel m_vm;
      /// <summary>
      /// The frame fields below are rebuilt by UpdateGripLocation. OnDrag reads them and OnDraw
      /// paints from them.
      /// </summary>
      private Point3d m_anchor;      // centre of the protractor
      private Plane m_plane;         // protractor plane (normal = roll axis)
      private double m_radius;
      private Vector3d m_roll_axis;   // first object's own x-axis, live on the grip
      /// <summary>
      /// Direction from the anchor to the grip's resting point on the rim.
      /// </summary>
      private Vector3d m_normal_axis; // initializer/fallback direction only, never the live arrow
      private Circle m_circle;

      // Drag state
      private double m_drag_start_angle;
      /// <summary>
      /// Cursor direction, projected into the protractor plane, at the drag's first frame; later
      /// angles are measured from it.
      /// </summary>
      private Vector3d m_drag_start_dir;
      /// <summary>
      /// Grip direction at the drag's first frame; the grip is placed by rotating this vector by
      /// the measured delta.
      /// </summary>
      private Vector3d m_drag_ref_dir;
      private bool m_is_dragging;
      private bool m_is_mouse_over;

      /// <summary>
      /// Lower bound on the protractor radius so a tiny or missing bounding box still gives a
      /// grabbable circle.
      /// </summary>
      private double MinRadius = 0.25;

      /// <summary>
      /// Sets colours, stores the delegates and builds a popup input, then computes the first
      /// frame. The delegates must be assigned before UpdateGripLocation runs, since it calls them.
      /// </summary>
      public RollGrip(
        ArrayCurveAdvancedViewModel vm,
        Color color,
        Func<double> getRoll,
        Action<double> setRoll,
        Func<Transform> getTransform)
        : base(Point3d.Origin)
      {
        GripColor = color;
        GripFillColor = color;
        GripRadius = 4.0f;
        m_vm = vm;
        m_get_roll = getRoll;
        m_set_roll = setRoll;
        m_get_transform = getTransform;
        // The popup holds one numeric box limited to 0–360 in steps of 1, bound to RollDegrees on
        // the view model.
        PopupInputs = new[]
        {
          new GripPopupInput(null, numericUpDown =>
          {
            numericUpDown.MinValue = 0;
            numericUpDown.MaxValue = 360;
            numericUpDown.DecimalPlaces = 0;
            numericUpDown.MaximumDecimalPlaces = 3;
            numericUpDown.Increment = 1.0;
            numericUpDown.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.RollDegrees);
          })
        };
        UpdateGripLocation();
      }

      public IReadOnlyList<GripPopupInput> PopupInputs { get; }

      /// <summary>
      /// A double click opens the value popup at the grip's position.
      /// </summary>
      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
        base.OnMouseDoubleClick(mouse);
      }

      /// <summary>
      /// Builds the protractor frame. The roll axis is the transform's image of X, and the circle
      /// lies in the plane normal to it. The anchor is the centre of the box's min-X face and the
      /// radius covers the box's transformed corners. With no box, a fixed small circle near the
      /// pivot is used.
      /// </summary>
      public void UpdateGripLocation()
      {
        if (m_is_dragging)
          return;

        Transform transform = m_get_transform();
        if (!transform.IsValid)
          transform = Transform.Identity;

        // The first column of the transform's linear part is where the X direction goes; if it has
        // zero length, world X is used.
        m_roll_axis = new Vector3d(transform.M00, transform.M10, transform.M20);
        if (!m_roll_axis.Unitize())
          m_roll_axis = Vector3d.XAxis;

        Vector3d x_axis = new Vector3d(transform.M00, transform.M10, transform.M20);
        if (!x_axis.Unitize())
          x_axis = Vector3d.XAxis;
        Vector3d y_axis = new Vector3d(transform.M01, transform.M11, transform.M21);
        if (!y_axis.Unitize())
          y_axis = Vector3d.YAxis;
        Vector3d z_axis = new Vector3d(transform.M02, transform.M12, transform.M22);
        if (!z_axis.Unitize())
          z_axis = Vector3d.ZAxis;

        BoundingBox bbox_world = BoundingBox.Unset;
        // The conduit's cached object box is preferred; the preview object's tight box is the
        // second choice.
        if (m_vm.Conduit != null && m_vm.Conduit.ObjectBoundingBox.IsValid)
        {
          bbox_world = m_vm.Conduit.ObjectBoundingBox;
        }
        else if (m_vm.Conduit?.PreviewObject != null && m_vm.Conduit.PreviewObject.IsValid)
        {
          bbox_world = m_vm.Conduit.PreviewObject.GetBoundingBox(true);
        }

        if (bbox_world.IsValid)
        {
          const double mid_y_curve_width = 0.5;
          const double mid_z_curve_height = 0.5;
          double local_mid_y_world = mid_y_curve_width * (bbox_world.Min.Y + bbox_world.Max.Y);
          double local_mid_z_world = mid_z_curve_height * (bbox_world.Min.Z + bbox_world.Max.Z);

          // The box coordinates are run through the transform, as points before transformation.
          // The anchor is the centre of the min-X face, and normal_local is the midpoint of that
          // face's bottom edge.
          Point3d anchor_local = new Point3d(bbox_world.Min.X, local_mid_y_world, local_mid_z_world);
          Point3d normal_local = new Point3d(bbox_world.Min.X, local_mid_y_world, bbox_world.Min.Z);

          Point3d anchor_t = anchor_local;
          anchor_t.Transform(transform);
          Point3d normal_t = normal_local;
          normal_t.Transform(transform);

          m_anchor = anchor_t;
          m_plane = new Plane(m_anchor, m_roll_axis);

          Vector3d bbox_vec = normal_t - m_anchor;
          // Removing the component along the roll axis projects the arrow direction into the
          // protractor plane. If nothing is left, -Z of the transform is used.
          Vector3d normal_dir = bbox_vec - (bbox_vec * m_roll_axis) * m_roll_axis;
          if (normal_dir.SquareLength <= RhinoMath.ZeroTolerance * RhinoMath.ZeroTolerance)
            normal_dir = -z_axis;
          normal_dir.Unitize();

          // The radius is the largest distance of any transformed corner from the anchor along the
          // y or z axis. Corners spanning y from -3 to 1 and z from -2 to 2 give radius 3.
          Point3d[] corners = bbox_world.GetCorners();
          double min_y = double.PositiveInfinity;
          double max_y = double.NegativeInfinity;
          double min_z = double.PositiveInfinity;
          double max_z = double.NegativeInfinity;
          foreach (Point3d corner in corners)
          {
            Point3d corner_t = corner;
            corner_t.Transform(transform);
            Vector3d corner_vec = corner_t - m_anchor;
            double corner_y = corner_vec * y_axis;
            double corner_z = corner_vec * z_axis;
            if (corner_y < min_y) min_y = corner_y;
            if (corner_y > max_y) max_y = corner_y;
            if (corner_z < min_z) min_z = corner_z;
            if (corner_z > max_z) max_z = corner_z;
          }
          double radius_y = Math.Max(Math.Abs(min_y), Math.Abs(max_y));
          double radius_z = Math.Max(Math.Abs(min_z), Math.Abs(max_z));

          m_radius = Math.Max(MinRadius, Math.Max(radius_y, radius_z));
          m_circle = new Circle(m_plane, m_radius);
          m_normal_axis = normal_dir;
          // The resting grip sits on the rim in the arrow direction.
          GripLocation = m_anchor + m_normal_axis * m_radius;
          Constrain(m_circle);
        }
        else
        {
          // No usable box: the anchor goes Max(0.25, 0.5) = 0.5 units behind the pivot along x,
          // with a 0.25 radius and the arrow pointing along -Z.
          Point3d pivot_world = m_vm.ObjectPivot;
          pivot_world.Transform(transform);
          m_anchor = pivot_world - x_axis * Math.Max(MinRadius, 0.5);
          m_plane = new Plane(m_anchor, m_roll_axis);
          m_radius = MinRadius;
          m_circle = new Circle(m_plane, m_radius);
          m_normal_axis = -z_axis;
          if (!m_normal_axis.Unitize())
            m_normal_axis = m_plane.XAxis;
          GripLocation = m_anchor + m_normal_axis * m_radius;
          Constrain(m_circle);
        }
      }

      /// <summary>
      /// The angle is the first frame's roll plus the signed angle, in the protractor plane,
      /// between the start and current cursor directions. The result is wrapped into [0, 360):
      /// start 350 plus 20 gives 10.
      /// </summary>
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        Vector3d to_cursor = newLocation - m_anchor;
        Vector3d cursor_dir = to_cursor - (to_cursor * m_roll_axis) * m_roll_axis;
        // A cursor on the roll axis has no in-plane direction. Reusing the start direction
        // mid-drag gives a zero delta, and before the drag the rest direction is used.
        if (!cursor_dir.Unitize())
          cursor_dir = m_is_dragging ? m_drag_start_dir : m_normal_axis;

        if (!m_is_dragging)
        {
          m_is_dragging = true;
          m_drag_start_dir = cursor_dir;
          m_drag_ref_dir = GripLocation - m_anchor;
          if (!m_drag_ref_dir.Unitize())
            m_drag_ref_dir = m_normal_axis;
          m_drag_start_angle = m_get_roll();
        }

        double delta_angle_rad = Vector3d.VectorAngle(m_drag_start_dir, cursor_dir, m_plane);
        double new_angle = m_drag_start_angle + RhinoMath.ToDegrees(delta_angle_rad);
        // The C# remainder keeps the sign, so -30 % 360 is -30 and the next step turns it into
        // 330.
        new_angle = new_angle % 360.0;
        if (new_angle < 0.0)
          new_angle += 360.0;

        if ((Keyboard.Modifiers & Keys.Shift) == Keys.Shift)
        {
          // Adaptive step: the angle that spans SnapMinPx pixels at the current zoom.
          double step = AdaptiveAngleStep(mouse.View?.ActiveViewport, m_anchor, m_radius, SnapMinPx);
          double snapped_angle = Math.Round(new_angle / step) * step;
          snapped_angle = snapped_angle % 360.0;
          if (snapped_angle < 0.0)
            snapped_angle += 360.0;

          double start_angle_norm = m_drag_start_angle % 360.0;
          if (start_angle_norm < 0.0)
            start_angle_norm += 360.0;
          // The snapped delta from the start angle is wrapped into [-180, 180]: snapped 10 with
          // start 350 gives -340, then 20, so the grip turns the short way.
          double normalized_delta = snapped_angle - start_angle_norm;
          if (normalized_delta > 180.0)
            normalized_delta -= 360.0;
          if (normalized_delta < -180.0)
            normalized_delta += 360.0;

          Vector3d snapped_dir = m_drag_ref_dir;
          snapped_dir.Transform(
            Transform.Rotation(RhinoMath.ToRadians(normalized_delta), m_roll_axis, Point3d.Origin));

          // Keep the grip and the text box on the same snapped angle.
          m_set_roll(snapped_angle);
          // The grip is rotated from the reference direction by the snapped delta, so it sits on
          // the same step that was sent to the setter.
          GripLocation = m_anchor + snapped_dir * m_circle.Radius;
        }
        else
        {
          // Without Shift the grip turns by the raw measured delta and the unsnapped angle is
          // sent.
          Vector3d snapped_dir = m_drag_ref_dir;
          snapped_dir.Transform(
            Transform.Rotation(delta_angle_rad, m_roll_axis, Point3d.Origin));

          m_set_roll(new_angle);
          GripLocation = m_anchor + snapped_dir * m_circle.Radius;
        }

        m_vm.Document.TimeoutActiveGet();
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        m_is_dragging = false;
        UpdateGripLocation();
        base.OnMouseUp(mouse);
      }

      /// <summary>
      /// Triggers a view redraw only when the hover state flips, so hover styling updates without
      /// redrawing on every mouse move.
      /// </summary>
      protected override bool IsMouseOver(MouseState mouse)
      {
        bool mouse_over = mouse.IsMouseOver(GripLocation);
        if (mouse_over != m_is_mouse_over)
        {
          m_is_mouse_over = mouse_over;
          m_vm.Document.Views.Redraw();
        }
        return base.IsMouseOver(mouse);
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
          return;

        if (m_vm.TargetCurve == null)
          return;

        // Reads the committed roll, which may have come from the popup rather than the drag.
        double angle = m_get_roll();

        // Paint straight from the frame computed at the last grip refresh,
        // and derive everything from the committed angle.
        Vector3d current_dir = GripLocation - m_anchor;
        if (!current_dir.Unitize())
          current_dir = m_normal_axis;

        // The grip's rim direction is turned by minus the committed angle about the roll axis. The
        // result is handed, with the angle, to DrawRotationProtractor.
        Vector3d display_dir = current_dir;
        display_dir.Transform(Transform.Rotation(
          -RhinoMath.ToRadians(angle), m_roll_axis, Point3d.Origin));

        ArrayCurveAdvancedViewModel.DrawRotationProtractor(args, m_anchor, m_roll_axis, display_dir, m_radius, angle, GripColor, m_vm.m_palette.CrosshairColor, m_is_mouse_over, m_is_dragging, m_drag_start_angle, GripRadius, Localization.LocalizeString("Roll: {0}", 3375));

        base.OnDraw(args);
      }

    }
    #endregion

    #region PitchGrip

    /// <summary>
    /// Rotation gizmo for pitch: a protractor flat against the object's +Y (width)
    /// face, with a double arrow gripped from its rim. The arrow always points at
    /// the current pitch angle.
    /// </summary>
    private partial class PitchGrip : GripUserInterfaceObject
    {
      /// <summary>
      /// Delegates that read the pitch value, read the first object's transform and write a new
      /// pitch value.
      /// </summary>
      private readonly Func<double> m_get_pitch;
      private readonly Func<Transform> m_get_transform;
      private readonly Action<double> m_set_pitch;

      // Frame fields are only ever assigned by UpdateGripLocation - never
      // inside the OnDraw call stack, so nothing here changes during paint.
      private readonly ArrayCurveAdvancedViewModel m_vm;
      private Point3d m_anchor;       // rotation pivot, on the +Y (width) face
      private Plane m_plane;          // protractor plane (normal = pitch axis)
      private double m_radius;
      private Vector3d m_pitch_axis;    // first object's own y-axis (width), live on the grip
      private Vector3d m_width_axis;    // same vector, kept for the fallback layout only
      /// <summary>
      /// Holds the transform's image of Z; it also serves as the fallback arrow direction.
      /// </summary>
      private Vector3d m_forward_axis; // along-curve direction, for the label text
      private Circle m_circle;

      // Drag state
      private double m_drag_start_angle;
      private Vector3d m_drag_start_dir;
      private Vector3d m_drag_ref_dir;
      private bool m_is_dragging;
      private bool m_is_mouse_over;

      /// <summary>
      /// Text colour derived once from the grip colour by the view model.
      /// </summary>
      private readonly Color m_text_color;

      private double MinRadius = 0.25;

      /// <summary>
      /// Wires the delegates and builds a 0–360 popup bound to PitchDegrees, then computes the
      /// first frame, so the delegates are set before UpdateGripLocation calls them.
      /// </summary>
      public PitchGrip(
        ArrayCurveAdvancedViewModel vm,
        Color color,
        Func<double> getPitch,
        Action<double> setPitch,
        Func<Transform> getTransform)
        : base(Point3d.Origin)
      {
        m_vm = vm;
        m_get_pitch = getPitch;
        m_set_pitch = setPitch;
        m_get_transform = getTransform;
        GripColor = color;
        GripFillColor = color;
        GripRadius = 4.0f;
        m_text_color = m_vm.TextColor(GripColor);
        PopupInputs = new[]
        {
          new GripPopupInput(null, numericUpDown =>
          {
            numericUpDown.MinValue = 0;
            numericUpDown.MaxValue = 360;
            numericUpDown.DecimalPlaces = 0;
            numericUpDown.MaximumDecimalPlaces = 3;
            numericUpDown.Increment = 1.0;
            numericUpDown.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.PitchDegrees);
          })
        };
        UpdateGripLocation();
      }

      public IReadOnlyList<GripPopupInput> PopupInputs { get; }

      /// <summary>
      /// A double click opens the value popup at the grip's position.
      /// </summary>
      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
        base.OnMouseDoubleClick(mouse);
      }


      /// <summary>
      /// Mirrors RollGrip's frame build around the transform's Y image. The anchor is the centre of
      /// the box's max-Y face, and the radius covers the transformed corners along the X and Z
      /// images.
      /// </summary>
      public void UpdateGripLocation()
      {
        if (m_is_dragging)
          return;

        Transform transform = m_get_transform();
        // Unlike RollGrip, an invalid transform leaves the whole previous frame untouched instead
        // of falling back to identity.
        if (!transform.IsValid)
          return;

        // The second and third columns of the linear part are the images of Y and Z; zero-length
        // ones fall back to world Y and Z.
        m_width_axis = new Vector3d(transform.M01, transform.M11, transform.M21);
        if (!m_width_axis.Unitize())
          m_width_axis = Vector3d.YAxis;
        m_pitch_axis = m_width_axis;
        m_forward_axis = new Vector3d(transform.M02, transform.M12, transform.M22);
        if (!m_forward_axis.Unitize())
          m_forward_axis = Vector3d.ZAxis;

        BoundingBox bbox_world = BoundingBox.Unset;
        if (m_vm.Conduit != null && m_vm.Conduit.ObjectBoundingBox.IsValid)
        {
          bbox_world = m_vm.Conduit.ObjectBoundingBox;
        }
        else if (m_vm.Conduit?.PreviewObject != null && m_vm.Conduit.PreviewObject.IsValid)
        {
          bbox_world = m_vm.Conduit.PreviewObject.GetBoundingBox(true);
        }

        if (bbox_world.IsValid)
        {
          const double mid_x_curve_width = 0.5;
          const double mid_z_curve_height = 0.5;
          double local_mid_x_world = mid_x_curve_width * (bbox_world.Min.X + bbox_world.Max.X);
          double local_mid_z_world = mid_z_curve_height * (bbox_world.Min.Z + bbox_world.Max.Z);

          // The anchor is the centre of the max-Y face, and normal_local is the midpoint of that
          // face's bottom edge, both run through the transform.
          Point3d anchor_local = new Point3d(local_mid_x_world, bbox_world.Max.Y, local_mid_z_world);
          Point3d normal_local = new Point3d(local_mid_x_world, bbox_world.Max.Y, bbox_world.Min.Z);

          Point3d anchor_t = anchor_local;
          anchor_t.Transform(transform);
          Point3d normal_t = normal_local;
          normal_t.Transform(transform);

          m_anchor = anchor_t;
          m_plane = new Plane(m_anchor, m_pitch_axis);

          Vector3d bbox_vec = normal_t - m_anchor;
          // The direction is projected into the protractor plane. If it is empty or cannot be
          // unitized, the Z image is used, then the plane's X axis.
          Vector3d normal_dir = bbox_vec - (bbox_vec * m_pitch_axis) * m_pitch_axis;
          if (normal_dir.SquareLength <= RhinoMath.ZeroTolerance * RhinoMath.ZeroTolerance || !normal_dir.Unitize())
          {
            normal_dir = m_forward_axis;
            if (!normal_dir.Unitize())
              normal_dir = m_plane.XAxis;
          }

          Vector3d world_x = new Vector3d(transform.M00, transform.M10, transform.M20);
          if (!world_x.Unitize())
            world_x = Vector3d.XAxis;
          Vector3d world_z = new Vector3d(transform.M02, transform.M12, transform.M22);
          if (!world_z.Unitize())
            world_z = Vector3d.ZAxis;

          // The radius is the largest distance of any transformed corner from the anchor along the
          // X or Z images, floored at MinRadius.
          Point3d[] corners = bbox_world.GetCorners();
          double min_along_x = double.PositiveInfinity;
          double max_along_x = double.NegativeInfinity;
          double min_along_z = double.PositiveInfinity;
          double max_along_z = double.NegativeInfinity;
          foreach (Point3d corner in corners)
          {
            Point3d corner_t = corner;
            corner_t.Transform(transform);
            Vector3d corner_vec = corner_t - m_anchor;
            double along_x = corner_vec * world_x;
            double along_z = corner_vec * world_z;
            if (along_x < min_along_x) min_along_x = along_x;
            if (along_x > max_along_x) max_along_x = along_x;
            if (along_z < min_along_z) min_along_z = along_z;
            if (along_z > max_along_z) max_along_z = along_z;
          }
          double extent_along_x = Math.Max(Math.Abs(min_along_x), Math.Abs(max_along_x));
          double extent_along_z = Math.Max(Math.Abs(min_along_z), Math.Abs(max_along_z));

          m_radius = Math.Max(MinRadius, Math.Max(extent_along_x, extent_along_z));
          m_circle = new Circle(m_plane, m_radius);

          GripLocation = m_anchor + normal_dir * m_radius;
          Constrain(m_circle);
        }
        else
        {
          // No usable box: the anchor goes 0.5 units past the pivot along the width axis, with a
          // 0.25 radius and the grip placed along the Z image.
          Point3d pivot_world = m_vm.ObjectPivot;
          pivot_world.Transform(transform);
          m_anchor = pivot_world + m_width_axis * Math.Max(MinRadius, 0.5);
          m_plane = new Plane(m_anchor, m_pitch_axis);
          m_radius = MinRadius;
          m_circle = new Circle(m_plane, m_radius);
          Vector3d fallback_dir = m_forward_axis;
          if (!fallback_dir.Unitize())
            fallback_dir = m_plane.XAxis;
          GripLocation = m_anchor + fallback_dir * m_radius;
          Constrain(m_circle);
        }
      }
    }
    #endregion
  }
}
