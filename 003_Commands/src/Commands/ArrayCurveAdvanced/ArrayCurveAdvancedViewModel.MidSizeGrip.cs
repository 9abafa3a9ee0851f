/*
 * Places and edits a direction grip for the array's mid size at the spot on the array that
 * Parameters.MidPosition selects. ComputeInstanceMid finds that spot as one instance, or a blend
 * of two neighbouring instances, among the view model's GripTransforms. It searches either by
 * index across all transforms or, in repeat-per-segment kink mode, only among instances whose
 * centres fall on the curve's first segment. ComputeFrameAtMid turns the result into an
 * orthonormal frame plus an axis chosen by m_axis_dir. UpdateDrawFromLiveMidWithFrozenAxis
 * re-anchors the drawn grip at the current mid point but keeps the stored axis m_drag_axis_frozen.
 * Sizes are read from and written to XMidSize, YMidSize and ZMidSize.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        private sealed partial class MidSizeGrip : DirectionGripUserInterfaceObject
        {
            /// <summary>
            /// Builds the numeric inputs for the grip popup, each bound two-way to the view model
            /// through the data context. In 3D scale mode all three axes are editable at once.
            /// Otherwise only the axis this grip drives is shown, without a label.
            /// </summary>
            private IReadOnlyList<GripPopupInput> BuildPopupInputs()
            {
                if (m_vm.IsScale3D)
                {
                    return new[]
                    {
                SizeInput("X:", n =>
                {
                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XMidSize);
                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableMidSizeControls);
                }),
                SizeInput("Y:", n =>
                {
                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YMidSize);
                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YMidEnabled);
                }),
                SizeInput("Z:", n =>
                {
                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZMidSize);
                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableMidSizeControls);
                }),
            };
                }

                // MinusX edits X and PlusZ edits Z. Every other direction falls to the default
                // case and edits Y, matching how GetPrimaryAxisSize reads Corner.
                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX:
                        return new[]{
                    SizeInput(null, n => {
                        n.BindDataContext(c=>c.Value, (ArrayCurveAdvancedViewModel m) => m.XMidSize);
                        n.BindDataContext(c=>c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableMidSizeControls);
                    }),
                };
                    case AxisDirection.PlusZ:
                        return new[]{
                    SizeInput(null, n => {
                        n.BindDataContext(c=>c.Value, (ArrayCurveAdvancedViewModel m) => m.ZMidSize);
                        n.BindDataContext(c=>c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableMidSizeControls);
                    }),
                };
                    default: // PlusY と Corner
                        return new[]{
                    SizeInput(null, n => {
                        n.BindDataContext(c=>c.Value, (ArrayCurveAdvancedViewModel m) => m.YMidSize);
                        n.BindDataContext(c=>c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YMidEnabled);
                    }),
                };
                }
            }
            /// <summary>
            /// Null whenever the view model is absent, so callers must check it before use.
            /// </summary>
            private Curve Curve => m_vm?.TargetCurve;

            /// <summary>
            /// True only when every condition holds: parameters exist, snapping to kinks is on, the
            /// kink mode repeats per segment, and the target curve is valid. When true,
            /// ComputeInstanceMid limits its search to the first kink-free segment.
            /// </summary>
            private bool UseRepeatFirstSegmentMode
            {
                get
                {
                    if (m_vm == null || m_vm.Parameters == null) return false;
                    if (!m_vm.Parameters.SnapToKinks) return false;
                    if (m_vm.Parameters.ArrayCurveKinkMode != ArrayCurveKinkHandlingMode.RepeatPerSegment) return false;
                    if (m_vm.TargetCurve == null || !m_vm.TargetCurve.IsValid) return false;
                    return true;
                }
            }

            /// <summary>
            /// Reads the three mid sizes from the view model, unchanged.
            /// </summary>
            private void GetXyzSizes(out double x, out double y, out double z)
            {
                x = m_vm.XMidSize;
                y = m_vm.YMidSize;
                z = m_vm.ZMidSize;
            }

            /// <summary>
            /// Directions with their own size field return it, and Corner reads YMidSize. Any other
            /// value goes to the m_get_size delegate.
            /// </summary>
            private double GetPrimaryAxisSize()
            {
                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX: return m_vm.XMidSize;
                    case AxisDirection.PlusY: return m_vm.YMidSize;
                    case AxisDirection.PlusZ: return m_vm.ZMidSize;
                    case AxisDirection.Corner: return m_vm.YMidSize;
                    default: return m_get_size();
                }
            }

            /// <summary>
            /// Writes the size for this grip's direction. For Corner, the target field depends on
            /// m_driver_axis_index, while GetPrimaryAxisSize always reads YMidSize for Corner.
            /// </summary>
            private void SetPrimaryAxisSize(double size)
            {
                if (m_axis_dir == AxisDirection.Corner)
                {
                    if (m_driver_axis_index == 0) m_vm.XMidSize = size;
                    else if (m_driver_axis_index == 2) m_vm.ZMidSize = size;
                    else m_vm.YMidSize = size;
                    return;
                }
                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX: m_vm.XMidSize = size; break;
                    case AxisDirection.PlusY: m_vm.YMidSize = size; break;
                    case AxisDirection.PlusZ: m_vm.ZMidSize = size; break;
                    default: m_set_size(size); break;
                }
            }

            /// <summary>
            /// Each of these helpers takes one column of the transform's 3x3 part, which is where
            /// the world axis lands after the transform. The result is unitized, and the world axis
            /// is used instead if the column has zero length. For example, a uniform scale of 2
            /// gives column (2,0,0), which becomes (1,0,0).
            /// </summary>
            private static Vector3d XDir(in Transform xform)
            {
                Vector3d v = new Vector3d(xform.M00, xform.M10, xform.M20);
                if (!v.Unitize()) v = Vector3d.XAxis;
                return v;
            }

            private static Vector3d YDir(in Transform xform)
            {
                Vector3d v = new Vector3d(xform.M01, xform.M11, xform.M21);
                if (!v.Unitize()) v = Vector3d.YAxis;
                return v;
            }

            private static Vector3d ZDir(in Transform xform)
            {
                Vector3d v = new Vector3d(xform.M02, xform.M12, xform.M22);
                if (!v.Unitize()) v = Vector3d.ZAxis;
                return v;
            }

            /// <summary>
            /// Orthonormalizes the pair, with y taking priority. Example: with x=(1,1,0) and
            /// y=(0,2,0), y becomes (0,1,0), and removing its share (dot product 1) leaves
            /// x=(1,0,0).
            /// </summary>
            private static void BuildFrameAxes(ref Vector3d xAxis, ref Vector3d yAxis, out Vector3d zAxis)
            {
                if (!yAxis.Unitize()) yAxis = Vector3d.YAxis;
                xAxis = xAxis - ((xAxis * yAxis) * yAxis);
                if (!xAxis.Unitize())
                {
                    // When x is parallel to y, the projection leaves nothing. Using Z cross y then
                    // gives a perpendicular x; for y=(0,1,0) it is (-1,0,0).
                    xAxis = Vector3d.CrossProduct(Vector3d.ZAxis, yAxis);
                }
                // Computed as x cross y. The reversed product is only a fallback for the
                // degenerate case.
                zAxis = Vector3d.CrossProduct(xAxis, yAxis);
                if (!zAxis.Unitize())
                {
                    zAxis = Vector3d.CrossProduct(yAxis, xAxis);
                }
            }

            /// <summary>
            /// Maps the world XY frame onto a plane at origin whose axes are the orthonormalized x
            /// and y. This means geometry built around the world origin ends up at the mid anchor.
            /// </summary>
            private static Transform FrameFromXy(Point3d origin, Vector3d xAxis, Vector3d yAxis)
            {
                BuildFrameAxes(ref xAxis, ref yAxis, out Vector3d zAxis);
                var wp = new Plane(origin, xAxis, yAxis);
                return Transform.PlaneToPlane(Plane.WorldXY, wp);
            }

            /// <summary>
            /// Finds the instance centre that a grip transform produces. The base point is the
            /// conduit's object bounding-box centre when that box is valid, otherwise ObjectPivot,
            /// otherwise the world origin. An invalid transform is treated as identity.
            /// </summary>
            private Point3d CenterFromTransform(in Transform xform)
            {
                BoundingBox source_bbox = m_vm?.Conduit != null ? m_vm.Conduit.ObjectBoundingBox : BoundingBox.Unset;
                Point3d c = source_bbox.IsValid ? source_bbox.Center : (m_vm != null ? m_vm.ObjectPivot : Point3d.Origin);
                c.Transform(xform.IsValid ? xform : Transform.Identity);
                return c;
            }

            /// <summary>
            /// Half of the distance between the two centres, measured along the unitized axis.
            /// Example: c0=(0,0,0), c1=(4,2,0) and axis (0,3,0) give a dot product of 2, so the
            /// result is 1. A zero axis gives 0.
            /// </summary>
            private static double GapHalf(Point3d c0, Point3d c1, Vector3d axis)
            {
                Vector3d a = axis;
                if (!a.Unitize()) return 0.0;
                return 0.5 * Math.Abs((c1 - c0) * a);
            }

            /// <summary>
            /// Orders and clamps the start and end locations to the curve domain, then stops the
            /// interval at the first G1 discontinuity after start. Example: domain [0,10],
            /// locations 8 and 2, kink at 5 gives [2,5].
            /// </summary>
            private bool TryGetFirstSegmentInterval(out double seg_t0, out double seg_t1)
            {
                seg_t0 = 0.0;
                seg_t1 = 0.0;
                Curve curve = m_vm?.TargetCurve;
                var prm = m_vm?.Parameters;
                if (curve == null || !curve.IsValid || prm == null) return false;
                double start = Math.Min(prm.StartLocation, prm.EndLocation);
                double end = Math.Max(prm.StartLocation, prm.EndLocation);
                var dom = curve.Domain;
                if (start < dom.T0) start = dom.T0;
                if (end > dom.T1) end = dom.T1;
                seg_t0 = start;
                seg_t1 = end;
                // The tolerance scales with the domain, so a kink sitting on the start itself does
                // not end the segment.
                double eps = Math.Max(RhinoMath.ZeroTolerance, 1e-12 * Math.Abs(dom.Length));
                double t = start;
                double curve_kink;
                if (curve.GetNextDiscontinuity(Continuity.G1_continuous, t, end, out curve_kink) && (curve_kink - start > eps)) seg_t1 = curve_kink;
                // Fails when the clamped interval is empty or shorter than ZeroTolerance.
                return seg_t1 > seg_t0 + RhinoMath.ZeroTolerance;
            }

            /// <summary>
            /// Turns MidPosition into a parameter on the full curve that lies inside the first
            /// segment, measured by arc length rather than by parameter.
            /// </summary>
            private bool TryGetFirstSegmentTargetT(out double target_t)
            {
                target_t = 0.0;
                Curve curve = m_vm?.TargetCurve;
                var prm = m_vm?.Parameters;
                if (curve == null || !curve.IsValid || prm == null) return false;
                if (!TryGetFirstSegmentInterval(out double dt0, out double dt1)) return false;
                double mid = prm.MidPosition;
                if (mid < 0.0) mid = 0.0;
                if (mid > 1.0) mid = 1.0;
                Curve seg = curve.Trim(dt0, dt1);
                if (seg == null || !seg.IsValid) return false;
                double seg_len = seg.GetLength();
                if (seg_len <= RhinoMath.ZeroTolerance) return false;
                // Example: a 6-unit segment with MidPosition 0.5 targets the point 3 units from
                // the segment start.
                double target_len = seg_len * mid;
                double target_seg_t;
                if (!seg.LengthParameter(target_len, out target_seg_t)) return false;
                Point3d target_pt = seg.PointAt(target_seg_t);
                double best_t;
                // ClosestPoint maps the point back onto the original curve, so target_t can be
                // compared with the instance parameters in ComputeInstanceMid.
                if (!curve.ClosestPoint(target_pt, out best_t)) return false;
                target_t = best_t;
                return true;
            }

            /// <summary>
            /// Convenience overload for callers that only need the anchor and axes. The between
            /// flag and the pair centres are discarded.
            /// </summary>
            private bool ComputeInstanceMid(out Point3d anchor, out Vector3d yAxis, out Vector3d xAxis)
            {
                bool dummy_between;
                Point3d dummy_c0, dummy_c1;
                return ComputeInstanceMid(out anchor, out yAxis, out xAxis, out dummy_between, out dummy_c0, out dummy_c1);
            }

            /// <summary>
            /// Returns false, leaving origin and world-axis defaults, when there are fewer than
            /// three transforms. On success, between tells whether the result blends two instances,
            /// with c0 and c1 as their centres. When it does not blend, c0 and c1 both equal the
            /// anchor.
            /// </summary>
            private bool ComputeInstanceMid(out Point3d anchor, out Vector3d yAxis, out Vector3d xAxis, out bool between, out Point3d c0, out Point3d c1)
            {
                anchor = Point3d.Origin; yAxis = Vector3d.YAxis; xAxis = Vector3d.XAxis;
                between = false; c0 = Point3d.Origin; c1 = Point3d.Origin;
                System.Collections.Generic.List<Transform> list = m_vm?.GripTransforms;
                if (list == null || list.Count < 3) return false;

                // The first-segment branch returns from inside and never falls through. If no
                // target can be found, the index-based search below is used instead.
                if (UseRepeatFirstSegmentMode && TryGetFirstSegmentInterval(out double seg0, out double seg1) && TryGetFirstSegmentTargetT(out double target_t))
                {
                    Curve curve = m_vm.TargetCurve;
                    if (curve == null || !curve.IsValid) return false;
                    var dom = curve.Domain;
                    double eps = Math.Max(RhinoMath.ZeroTolerance, 1e-12 * Math.Abs(dom.Length));
                    // Gathers every instance whose centre projects onto the curve within the first
                    // segment, allowing eps of slack at both ends. Transforms whose centre has no
                    // closest point are skipped.
                    var hits = new System.Collections.Generic.List<(double t, Transform x)>(list.Count);
                    for (int i = 0; i < list.Count; i++)
                    {
                        Transform xi = list[i];
                        if (!xi.IsValid) xi = Transform.Identity;
                        Point3d c = CenterFromTransform(in xi);
                        double ti;
                        if (!curve.ClosestPoint(c, out ti)) continue;
                        if (ti + eps < seg0 || ti > seg1 + eps) continue;
                        hits.Add((ti, xi));
                    }
                    if (hits.Count >= 3)
                    {
                        // After sorting by parameter, hits closer than five eps to the last kept
                        // hit are dropped. This stops instances that project onto the same curve
                        // spot from forming a zero-length pair.
                        hits.Sort((h0, h1) => h0.t.CompareTo(h1.t));
                        var dedup = new System.Collections.Generic.List<(double t, Transform x)>(hits.Count);
                        const double dedup_factor = 5.0;
                        for (int i = 0; i < hits.Count; i++)
                        {
                            if (dedup.Count == 0) { dedup.Add(hits[i]); continue; }
                            if (Math.Abs(hits[i].t - dedup[dedup.Count - 1].t) > eps * dedup_factor) dedup.Add(hits[i]);
                        }
                        hits = dedup;
                    }
                    // This branch needs at least three distinct instances on the segment, just as
                    // the index-based search needs three transforms.
                    if (hits.Count < 3) return false;

                    int lo = -1, hi = -1; double pair_blend = 0.0;
                    // A target at or before the first hit, or at or after the last hit, snaps to
                    // that single instance. Otherwise the loop finds the pair whose parameters
                    // bracket it.
                    if (target_t <= hits[0].t + eps) { lo = 0; hi = 0; }
                    else if (target_t >= hits[hits.Count - 1].t - eps) { lo = hits.Count - 1; hi = hits.Count - 1; }
                    else
                    {
                        for (int i = 0; i < hits.Count - 1; i++)
                        {
                            if (hits[i].t - eps <= target_t && target_t < hits[i + 1].t - eps) { lo = i; hi = i + 1; break; }
                        }
                        // Covers a target that falls into no bracket because of the eps shifts. It
                        // is assigned to the last pair.
                        if (lo < 0) { lo = hits.Count - 2; hi = hits.Count - 1; }
                    }
                    pair_blend = 0.0;
                    if (lo != hi)
                    {
                        double t0 = hits[lo].t, dt = hits[hi].t - t0;
                        // Example: a pair at t=2 and t=4 with target_t=2.5 gives a blend of 0.25.
                        // A pair almost at the same parameter collapses to hi instead.
                        if (dt <= eps * 5.0) { lo = hi; pair_blend = 0.0; }
                        else { pair_blend = (target_t - t0) / dt; if (pair_blend < 0.0) pair_blend = 0.0; if (pair_blend > 1.0) pair_blend = 1.0; }
                    }
                    // A blend under 1% uses the lower instance directly. Blends close to 1 are
                    // still interpolated.
                    if (lo == hi || pair_blend < 0.01)
                    {
                        Transform xs0 = hits[lo].x;
                        if (!xs0.IsValid) xs0 = Transform.Identity;
                        anchor = CenterFromTransform(in xs0);
                        xAxis = XDir(in xs0);
                        yAxis = YDir(in xs0);
                        between = false;
                        c0 = anchor;
                        c1 = anchor;
                    }
                    else
                    {
                        Transform xs0 = hits[lo].x, xs1 = hits[hi].x;
                        if (!xs0.IsValid) xs0 = Transform.Identity;
                        if (!xs1.IsValid) xs1 = Transform.Identity;
                        Point3d c0pair = CenterFromTransform(in xs0);
                        Point3d c1pair = CenterFromTransform(in xs1);
                        between = true;
                        c0 = c0pair; c1 = c1pair;
                        // The anchor and the axes are interpolated linearly between the two
                        // instances. Interpolated axes can lose unit length and perpendicularity,
                        // so they are rebuilt below.
                        anchor = c0pair + (c1pair - c0pair) * pair_blend;
                        Vector3d xa0 = XDir(in xs0), xa1 = XDir(in xs1);
                        xAxis = xa0 * (1.0 - pair_blend) + xa1 * pair_blend;
                        Vector3d ya0 = YDir(in xs0), ya1 = YDir(in xs1);
                        yAxis = ya0 * (1.0 - pair_blend) + ya1 * pair_blend;
                    }
                    if (!yAxis.Unitize()) yAxis = Vector3d.YAxis;
                    Vector3d pair_z = Vector3d.CrossProduct(xAxis, yAxis);
                    if (pair_z.Length < 1e-6) pair_z = Vector3d.ZAxis;
                    // Because y cross (x cross y) equals the part of x perpendicular to y, this
                    // keeps y exact and squares x against it.
                    xAxis = Vector3d.CrossProduct(yAxis, pair_z);
                    if (!xAxis.Unitize()) xAxis = Vector3d.XAxis;
                    return true;
                }

                // Index-based search: MidPosition is spread over the transform list in order.
                int n = list.Count;
                bool is_closed = false;
                if (Curve != null && Curve.IsClosed)
                {
                    // The array counts as closed only when the curve is closed and the
                    // start-to-end span covers the whole domain. In that case the last instance
                    // and the first instance are neighbours.
                    double span = Math.Abs(m_vm.EndLocation - m_vm.StartLocation);
                    double domain_len = Curve.Domain.Length;
                    if (Math.Abs(span - domain_len) < RhinoMath.ZeroTolerance * 10.0)
                        is_closed = true;
                }
                double t = m_vm.Parameters.MidPosition;
                if (t < 0.0) t = 0.0; if (t > 1.0) t = 1.0;
                // Open arrays spread over n-1 gaps and closed arrays over n. Example: open n=5
                // with t=0.6 gives x=2.4, so instances 2 and 3 with a blend of 0.4. Closed n=4
                // with t=0.9 gives x=3.6, so instances 3 and 0.
                double x = (is_closed ? n : n - 1) * t;
                if (is_closed && x >= n) x = x % n;
                int a = (int)Math.Floor(x), b = (int)Math.Ceiling(x);
                // The modulo wraps b past the end for closed arrays. With t=1, x=4 wraps to 0, so
                // the first instance is used.
                if (is_closed) { a %= n; b %= n; }
                else { if (a < 0) a = 0; if (b >= n) b = n - 1; }
                double blend = (double)(x - Math.Floor(x));
                // Fractions under 1%, or an index that lands exactly on one instance, use that
                // instance as it is.
                if (blend < 0.01 || a == b)
                {
                    Transform xs = list[a];
                    if (!xs.IsValid) xs = Transform.Identity;
                    anchor = CenterFromTransform(in xs);
                    xAxis = XDir(in xs);
                    yAxis = YDir(in xs);
                    between = false;
                    c0 = anchor;
                    c1 = anchor;
                }
                else
                {
                    Transform x0 = list[a], x1 = list[b];
                    if (!x0.IsValid) x0 = Transform.Identity;
                    if (!x1.IsValid) x1 = Transform.Identity;
                    Point3d a0 = CenterFromTransform(in x0);
                    Point3d a1 = CenterFromTransform(in x1);
                    between = true;
                    c0 = a0; c1 = a1;
                    anchor = a0 + (a1 - a0) * blend;
                    Vector3d xa0 = XDir(in x0), xa1 = XDir(in x1);
                    xAxis = xa0 * (1.0 - blend) + xa1 * blend;
                    Vector3d ya0 = YDir(in x0), ya1 = YDir(in x1);
                    yAxis = ya0 * (1.0 - blend) + ya1 * blend;
                }
                // The same re-orthogonalization as in the first-segment branch.
                if (!yAxis.Unitize()) yAxis = Vector3d.YAxis;
                Vector3d z = Vector3d.CrossProduct(xAxis, yAxis);
                if (z.Length < 1e-6) z = Vector3d.ZAxis;
                xAxis = Vector3d.CrossProduct(yAxis, z);
                if (!xAxis.Unitize()) xAxis = Vector3d.XAxis;
                return true;
            }

            /// <summary>
            /// Extends ComputeInstanceMid into the grip's frame and axis. If the mid cannot be
            /// found, every output keeps its default, including an unset axis line.
            /// </summary>
            private void ComputeFrameAtMid(out Point3d anchor, out Vector3d axis, out Transform frame, out Line axisLine, out bool between, out Point3d c0, out Point3d c1)
            {
                anchor = Point3d.Origin;
                axis = Vector3d.YAxis;
                frame = Transform.Identity;
                axisLine = Line.Unset;
                between = false;
                c0 = Point3d.Origin;
                c1 = Point3d.Origin;

                if (ComputeInstanceMid(out Point3d mid_origin, out Vector3d mid_yDir, out Vector3d mid_xDir, out bool mid_between, out Point3d mid_c0, out Point3d mid_c1))
                {
                    Vector3d xDir = mid_xDir;
                    Vector3d yDir = mid_yDir;
                    // z is x cross y, matching BuildFrameAxes, so PlusZ points the same way as the
                    // frame's own z.
                    Vector3d zDir = Vector3d.CrossProduct(xDir, yDir);
                    if (!zDir.Unitize()) zDir = Vector3d.ZAxis;

                    anchor = mid_origin;
                    frame = FrameFromXy(anchor, xDir, yDir);
                    between = mid_between;
                    c0 = mid_c0;
                    c1 = mid_c1;

                    switch (m_axis_dir)
                    {
                        case AxisDirection.MinusX:
                            axis = -xDir;
                            break;
                        case AxisDirection.PlusZ:
                            axis = zDir;
                            break;
                        case AxisDirection.Corner:
                            // Corner points diagonally across the y-z plane, weighted by the
                            // half-sizes and never less than MinHalfWidth. Example: YMidSize 4 and
                            // ZMidSize 2 weight y by 2 and z by 1, provided MinHalfWidth is at
                            // most 1, and the result is then unitized.
                            double wid = Math.Max(m_vm.YMidSize * 0.5, MinHalfWidth);
                            double hei = Math.Max(m_vm.ZMidSize * 0.5, MinHalfWidth);
                            axis = (yDir * wid) + (zDir * hei);
                            if (!axis.Unitize()) axis = yDir;
                            break;
                        default: // PlusY と未知の値
                            axis = yDir;
                            break;
                    }

                    // A long finite line from the anchor along the axis, 10000 units in model
                    // units.
                    axisLine = new Line(anchor, anchor + axis * 10000.0);
                }
            }

            /// <summary>
            /// Re-centres the drawn grip on the current mid anchor while keeping the stored axis
            /// m_drag_axis_frozen, so the drawn direction does not follow a recomputed frame.
            /// </summary>
            private void UpdateDrawFromLiveMidWithFrozenAxis(double half_width_override)
            {
                Point3d live_anchor;
                bool live_between;
                Point3d c0, c1;
                ComputeFrameAtMid(out live_anchor, out _, out _, out _, out live_between, out c0, out c1);

                // When the mid sits between two instances, the grip is pushed out by half their
                // spacing along the stored axis. This puts the grip beyond the outer instance edge
                // instead of the gap centre.
                double target_pivot_gap = live_between
                    ? GapHalf(c0, c1, m_drag_axis_frozen)
                    : 0.0;

                double half = half_width_override;
                if (half < MinHalfWidth) half = MinHalfWidth;

                // Example: with a gap of 1 and half of 3, the grip sits 4 units along the axis
                // from the anchor and the opposite point sits 4 units back.
                double opp_half = target_pivot_gap + half;
                if (opp_half < target_pivot_gap + MinHalfWidth) opp_half = target_pivot_gap + MinHalfWidth;

                m_draw_center = live_anchor;
                m_draw_opposite = m_draw_center - (m_drag_axis_frozen * opp_half);

                GripLocation = m_draw_center + (m_drag_axis_frozen * opp_half);
                GripDirection = m_drag_axis_frozen;
            }
        }
    }
}
