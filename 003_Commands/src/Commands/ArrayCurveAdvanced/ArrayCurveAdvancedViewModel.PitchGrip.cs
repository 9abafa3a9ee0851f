/*
 * Adds to the array view model a grip color palette, a cache key and value for grip placement, and
 * the drag, hover and draw behavior of the pitch grip. A drag projects the cursor onto the plane
 * perpendicular to the pitch axis and measures the angle swept since the drag began. It wraps that
 * angle into 0 to 360 degrees, snaps it when Shift is held, and pushes it through m_set_pitch
 * while moving the grip around the anchor. Drawing rebuilds the zero-pitch direction from the grip
 * position and the current pitch, and passes both to the shared protractor drawer.
 */
using System;
using System.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;

#pragma warning disable 1591

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        private sealed class GripColorPalette
        {
            public readonly Color CrosshairColor;
            public readonly Color FeedbackColor;
            public readonly Color UAxisColor;
            public readonly Color VAxisColor;
            public readonly Color WAxisColor;

            /// <summary>
            /// Arguments come in the order crosshair, U, V, W, feedback, which differs from the
            /// field order.
            /// </summary>
            public GripColorPalette(Color crosshair, Color u, Color v, Color w, Color feedback)
            {
                CrosshairColor = crosshair;
                FeedbackColor = feedback;
                UAxisColor = u;
                VAxisColor = v;
                WAxisColor = w;
            }
        }
        /// <summary>
        /// Equality compares the transform hash, both flags and the curve id exactly, and the four
        /// double values within 1e-9, so tiny floating-point drift still counts as the same
        /// context.
        /// </summary>
        private readonly struct GripContextKey
        {
            private readonly int m_transform_hash;
            private readonly double m_start_size;
            private readonly double m_rot_or_zero;
            private readonly bool m_use_rot;
            private readonly bool m_reverse;
            private readonly Guid m_curve_id;
            private readonly double m_raw_w;
            private readonly double m_raw_h;

            public GripContextKey(int th, double startSize, double rotOrZero, bool useRot, bool reverse, Guid curveId, double rawW, double rawH)
            {
                m_transform_hash = th; m_start_size = startSize; m_rot_or_zero = rotOrZero; m_use_rot = useRot; m_reverse = reverse; m_curve_id = curveId; m_raw_w = rawW; m_raw_h = rawH;
            }
            public bool Equals(GripContextKey o) =>
                m_transform_hash == o.m_transform_hash && m_use_rot == o.m_use_rot && m_reverse == o.m_reverse && m_curve_id == o.m_curve_id
                && NearlyEqual(m_start_size, o.m_start_size) && NearlyEqual(m_rot_or_zero, o.m_rot_or_zero) && NearlyEqual(m_raw_w, o.m_raw_w) && NearlyEqual(m_raw_h, o.m_raw_h);
            static bool NearlyEqual(double a, double b) => Math.Abs(a - b) <= 1e-9;
        }

        private readonly struct GripContextValue
        {
            public readonly Point3d Center;
            public readonly Vector3d ForwardAxis;
            public readonly Line AxisLine;
            public readonly Point3d Edge0;
            public readonly double FirstWidth;

            public GripContextValue(Point3d c, Vector3d f, Line axis, Point3d e0, double w)
            {
                Center = c; ForwardAxis = f; AxisLine = axis; Edge0 = e0; FirstWidth = w;
            }
        }

        private enum Axis
        {
            X,
            Y,
            Z
        }

        private partial class PitchGrip : GripUserInterfaceObject
        {
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                // Removing the component along m_pitch_axis, which assumes a unit-length axis,
                // leaves the cursor offset in the rotation plane. If the cursor lies on the axis
                // the result is zero and a fallback direction is used.
                var v = newLocation - m_anchor;
                var planarDir = v - (v * m_pitch_axis) * m_pitch_axis;
                if (!planarDir.Unitize())
                {
                    planarDir = m_is_dragging ? m_drag_start_dir : m_forward_axis;
                }

                // The first OnDrag of a drag records the start direction, the grip's reference
                // direction and the pitch at that moment. Later calls measure against these until
                // OnMouseUp clears m_is_dragging.
                if (!m_is_dragging)
                {
                    m_is_dragging = true;
                    m_drag_start_dir = planarDir;
                    m_drag_ref_dir = GripLocation - m_anchor;
                    if (!m_drag_ref_dir.Unitize())
                    {
                        m_drag_ref_dir = m_forward_axis;
                    }
                    m_drag_start_angle = m_get_pitch();
                }

                // Angle from the start direction to the current direction, measured in m_plane.
                // Example: a start pitch of 350 plus a 20 degree sweep gives 370, which wraps to
                // 10. C# % keeps the sign, so a negative sum such as -15 is lifted to 345.
                var delta = Vector3d.VectorAngle(m_drag_start_dir, planarDir, m_plane);
                var raw_pitch_deg = m_drag_start_angle + RhinoMath.ToDegrees(delta);
                raw_pitch_deg %= 360.0;
                if (raw_pitch_deg < 0.0)
                {
                    raw_pitch_deg += 360.0;
                }

                var rotated_dir = m_drag_ref_dir;
                // With Shift held, the pitch snaps to multiples of the step from
                // AdaptiveAngleStep. For example, a raw 47 with a 15 degree step rounds to 45.
                if ((int)(Keyboard.Modifiers & Keys.Shift) != 0)
                {
                    var ptVp = mouse.View?.ActiveViewport;
                    var stepDeg = AdaptiveAngleStep(ptVp, m_anchor, m_radius, SnapMinPx);
                    var snapped = Math.Round(raw_pitch_deg / stepDeg) * stepDeg;
                    snapped %= 360.0;
                    if (snapped < 0.0)
                    {
                        snapped += 360.0;
                    }

                    var start_mod = m_drag_start_angle % 360.0;
                    if (start_mod < 0.0)
                    {
                        start_mod += 360.0;
                    }

                    // The grip turns from its reference direction by the snapped angle minus the
                    // start pitch, taken the short way round. For example, a start of 350 and a
                    // snapped 10 give -340, which is corrected to +20.
                    var delta_deg = snapped - start_mod;
                    if (delta_deg > 180.0)
                    {
                        delta_deg -= 360.0;
                    }
                    if (delta_deg < -180.0)
                    {
                        delta_deg += 360.0;
                    }
                    rotated_dir.Transform(Transform.Rotation(RhinoMath.ToRadians(delta_deg), m_pitch_axis, Point3d.Origin));
                    m_set_pitch(snapped);
                    // The grip sits at m_circle.Radius from the anchor, while snapping and drawing
                    // use m_radius.
                    GripLocation = m_anchor + rotated_dir * m_circle.Radius;
                }
                else
                {
                    // Without Shift, the reference direction is rotated by the measured sweep
                    // itself, so the grip follows the cursor.
                    rotated_dir.Transform(Transform.Rotation(delta, m_pitch_axis, Point3d.Origin));
                    m_set_pitch(raw_pitch_deg);
                    GripLocation = m_anchor + rotated_dir * m_circle.Radius;
                }

                m_vm.Document.TimeoutActiveGet();
            }

            protected override void OnMouseUp(MouseState mouse)
            {
                // Clearing the flag makes the next OnDrag capture fresh start values.
                m_is_dragging = false;
                UpdateGripLocation();
                base.OnMouseUp(mouse);
            }

            protected override bool IsMouseOver(MouseState mouse)
            {
                // Redraws only when the hover state changes, so the highlight updates without a
                // redraw on every mouse move. The return value comes from the base class, not from
                // isNowOver.
                var isNowOver = mouse.IsMouseOver(GripLocation);
                if (isNowOver != m_is_mouse_over)
                {
                    m_is_mouse_over = isNowOver;
                    m_vm.Document.Views.Redraw();
                }
                return base.IsMouseOver(mouse);
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                // Nothing is drawn without grip transforms or a target curve.
                if (m_vm.GripTransforms == null || m_vm.GripTransforms.Count == 0)
                {
                    return;
                }
                if (m_vm.TargetCurve == null)
                {
                    return;
                }

                var pitch = m_get_pitch();

                var current_dir = GripLocation - m_anchor;
                if (!current_dir.Unitize())
                {
                    current_dir = m_forward_axis;
                }

                // Rotating the grip direction back by the current pitch recovers the zero-pitch
                // direction. For example, a grip at 30 degrees with a pitch of 30 gives the 0
                // degree reference that the protractor measures from.
                var ref_dir = current_dir;
                ref_dir.Transform(Transform.Rotation(-RhinoMath.ToRadians(pitch), m_pitch_axis, Point3d.Origin));

                DrawRotationProtractor(
                args,
                m_anchor,
                m_pitch_axis,
                ref_dir,
                m_radius,
                pitch,
                GripColor,
                m_vm.m_palette.CrosshairColor,
                m_is_mouse_over,
                m_is_dragging,
                m_drag_start_angle,
                GripRadius,
                Localization.LocalizeString("Pitch: {0}", 3379));
                base.OnDraw(args);
            }
        }
    }
}
