/*
 * Builds the on-screen controls and preview for an array laid out along curves, and lets the user
 * copy an existing array's settings onto new curves. MatchFromExistingArray first reads stored
 * array data from the picked objects, either from an array object or from the curve or edge that
 * drives one. It then collects target curves, loads the stored settings into the session and
 * applies every target as a preview. Grips are created lazily, registered with
 * Document.ViewUserInterface, kept in fields and set back to null on removal, so the next update
 * recreates them. The getter and setter pairs let each grip read and write one sizing, offset or
 * angle property. The nested conduit holds the transforms, the source objects or block definition,
 * and one transform list per extra target curve.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using Rhino;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using Rhino.Runtime;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        private static readonly double SMinValue = 0.0001;
        /// <summary>
        /// Static, so the auto-chain choice outlives one match session; MatchFromExistingArray
        /// overwrites it from the toggle after the target pick and then builds each target drive
        /// with it.
        /// </summary>
        internal static bool s_auto_chain = true;
        private static readonly double[] AngleStepLadder = new[] { 15.0, 5.0, 1.0, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01 };

        /// <summary>
        /// Rescales the three sizes with a single factor so they keep the proportions of the raw
        /// extents in `a`. The factor comes from the axis that moved farthest. Example: raw (10, 5,
        /// 2), tol 0.01, sizes (12, 5, 2) give errX 2 and the others 0, so scale 12/10 = 1.2 and
        /// the result is (12, 6, 2.4). If all three raw extents are at most 0.001, the sizes are
        /// left untouched.
        /// </summary>
        private static void SnapSizes(ref double sizeX, ref double sizeY, ref double sizeZ, ref SnapBasis a)
        {
            bool zeroX = a.raw_x <= 0.001;
            bool zeroY = a.raw_y <= 0.001;
            bool zeroZ = a.raw_z <= 0.001;
            if (zeroX && zeroY && zeroZ) return;
            // A usable axis must exceed both 0.001 and the tolerance. An axis between the two is
            // still rescaled below, but it can never supply the scale factor.
            bool nzX = !zeroX && a.raw_x > a.tol, nzY = !zeroY && a.raw_y > a.tol, nzZ = !zeroZ && a.raw_z > a.tol;
            bool dX = nzX && Math.Abs(sizeX - a.raw_x) <= a.tol;
            bool dY = nzY && Math.Abs(sizeY - a.raw_y) <= a.tol;
            bool dZ = nzZ && Math.Abs(sizeZ - a.raw_z) <= a.tol;
            double scale;
            // If every usable axis is already within tolerance of its raw extent, the scale snaps
            // back to exactly 1. Example: sizes (10.001, 5, 2) with raw (10, 5, 2) and tol 0.01 give
            // scale 1 and the result (10, 5, 2).
            if ((!nzX || dX) && (!nzY || dY) && (!nzZ || dZ)) scale = 1.0;
            else
            {
                // Unusable axes get negative infinity, so they lose every comparison against a
                // usable axis.
                double errX = nzX ? Math.Abs(sizeX - a.raw_x) : double.NegativeInfinity;
                double errY = nzY ? Math.Abs(sizeY - a.raw_y) : double.NegativeInfinity;
                double errZ = nzZ ? Math.Abs(sizeZ - a.raw_z) : double.NegativeInfinity;
                // Y is the default pick, with the raw extent taken from the first usable of Y, X,
                // Z. Ties go to X first, then Z: errX = errY = 3 selects X.
                double cur = sizeY, raw = nzY ? a.raw_y : (nzX ? a.raw_x : a.raw_z);
                if (errX >= errY && errX >= errZ && nzX) { cur = sizeX; raw = a.raw_x; }
                else if (errZ >= errX && errZ >= errY && nzZ) { cur = sizeZ; raw = a.raw_z; }
                // Guards against dividing by a raw extent at or below the tolerance. That would
                // happen if only the Y fallback applied and no axis were usable.
                scale = raw > a.tol ? cur / raw : 1.0;
            }
            // Axes whose raw extent is at most 0.001 are pinned to 0 instead of being scaled.
            sizeX = zeroX ? 0.0 : a.raw_x * scale;
            sizeY = zeroY ? 0.0 : a.raw_y * scale;
            sizeZ = zeroZ ? 0.0 : a.raw_z * scale;
        }

        private bool is_object_missing(RhinoObject o)
        {
            // Looks the object up by its runtime serial number, so an object deleted from the
            // document counts as missing even though the reference is still held. is_object_live
            // below is the exact negation.
            return o == null || Document.Objects.Find(o.RuntimeSerialNumber) == null;
        }

        private bool is_object_live(RhinoObject o)
        {
            return o != null && Document.Objects.Find(o.RuntimeSerialNumber) != null;
        }

        // Matches an existing array's settings, then lets the user pick target
        // curves and applies the matched parameters across every selected curve
        // at once — a preview, not committed output yet.
        private void MatchFromExistingArray()
        {
            var go = new GetObject();
            // Preselection is turned off, so objects already selected are not taken as the answer
            // and the user must pick.
            go.EnablePreSelect(false, true);
            go.SetCommandPrompt(Localization.LocalizeString("Select an existing array, or the curve or edge that drives one, to match", 4059));
            go.GeometryFilter = ObjectType.AnyObject;
            go.SubObjectSelect = true;
            go.GroupSelect = true;
            // With a maximum of -1, picking ends as soon as one object is selected.
            go.GetMultiple(1, -1);
            // Runs before the result check, so highlights are also cleared when the pick is
            // cancelled.
            Document.Objects.UnselectAll(false);
            Document.Views.Redraw();

            if (go.CommandResult() != Result.Success)
                return;

            var ud = ResolveSourceArrayUserData(go);
            if (ud == null)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("The selection has no associated array objects to match.", 4060));
                return;
            }

            // The stored settings must parse, and the array's source must still exist, before
            // anything is changed. Each failure prints a message and leaves the session as it was.
            var match = ArrayCurveAdvancedParametersJson.Deserialize(ud.ParametersJson);
            if (match == null)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("The selected array's parameters could not be read.", 4061));
                return;
            }
            if (!SourceArrayHasGeometry(ud))
            {
                RhinoApp.WriteLine(Localization.LocalizeString("The array's source objects no longer exist.", 4062));
                return;
            }

            var go2 = new GetObject();
            go2.SetCommandPrompt(Localization.LocalizeString("Select target curves or edges to receive the array", 4063));
            ConfigureDrivePathPick(go2);
            go2.GroupSelect = false;
            go2.EnablePreSelect(false, true);
            var autoChainToggle = AddAutoChainToggle(go2);

            GetResult res;
            // Clicking a command-line option such as the auto-chain toggle returns
            // GetResult.Option, so the loop asks again. Only an object result, a cancel or another
            // result ends the pick. A maximum of 0 means the user finishes with Enter.
            do
            {
                res = go2.GetMultiple(1, 0);
            } while (res == GetResult.Option);

            s_auto_chain = autoChainToggle.CurrentValue;
            Document.Objects.UnselectAll(false);
            Document.Views.Redraw();
            if (res != GetResult.Object)
                return;

            // The array's own drive path, rebuilt from the stored curve id and encoded components.
            // It is used to drop the source curve if the user picks it again as a target.
            var sourceDrive = new DriveReference(ud.CurveId, DriveReference.DecodeComponents(ud.CurveComponentsEncoded));
            var picks = new List<DriveReference>();
            for (int i = 0; i < go2.ObjectCount; i++)
            {
                var picked = go2.Object(i);
                // Picks that do not resolve to a drive curve are skipped silently. If nothing
                // usable remains, the method returns before touching the session.
                if (DriveReference.ResolveDriveCurve(picked) == null)
                    continue;
                var d = BuildDrive(picked, s_auto_chain, Document);
                if (!d.Equals(sourceDrive)) picks.Add(d);
            }
            if (picks.Count == 0) return;

            // The flag is true only while the stored session is applied.
            m_applying_edits = true;
            ApplySessionFromUserData(ud, match);
            m_applying_edits = false;

            // Don't lock in the very first pick yet — apply every pick (first one
            // too) as a preview, so you can see them all update at once before
            // committing.
            ClearAdditionalTargetCurves();
            // The first pick becomes the main drive path; the rest are added as extra targets.
            // Clearing first keeps extras from an earlier match from piling up with the new ones.
            ApplyDrivePath(picks[0], false);
            AddAdditionalTargetDrives(picks.Skip(1));
            // The count covers the main path plus the extra targets.
            RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Matched the array onto {0} curve(s).", 4064), picks.Count));
        }

        // True iff `ud`'s source object(s) still exist in the document — a matched
        // array isn't a self-contained copy; referencing a source object that's
        // since been deleted is a real failure mode, not just a possibility.
        private bool SourceArrayHasGeometry(ArrayCurveAdvancedUserData ud)
        {
            // Block-mode arrays count as present while their block definition can still be found
            // by id.
            if (ud.WasBlockMode)
                return Document.InstanceDefinitions.FindId(ud.BlockDefinitionId) != null;
            // Scans every document object for array data from the same command run and returns
            // true at the first one whose source object id still resolves. The cost grows with
            // document size.
            foreach (var obj in Document.Objects.GetObjectList(ObjectType.AnyObject))
            {
                var other = ArrayCurveAdvancedUserData.TryGet(obj);
                if (other == null) continue;
                if (other.CommandInstance != ud.CommandInstance) continue;
                if (other.SourceObjectId != Guid.Empty && Document.Objects.FindId(other.SourceObjectId) != null)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Finds the stored array data for a pick in two passes. The first pass looks for a
        /// directly picked array object. The second looks for a picked curve or edge that drives an
        /// array. Within each pass the first match in pick order wins, and null means neither pass
        /// matched.
        /// </summary>
        private ArrayCurveAdvancedUserData ResolveSourceArrayUserData(GetObject go)
        {
            // First try any directly selected array object itself.
            for (int i = 0; i < go.ObjectCount; i++)
            {
                var obj = go.Object(i).Object();
                if (obj == null) continue;
                var ud = ArrayCurveAdvancedUserData.TryGet(obj);
                // Data whose SelfId names a different object is skipped, so only the object that
                // the data identifies as itself is accepted.
                if (ud != null && (ud.SelfId == Guid.Empty || ud.SelfId == obj.Id))
                    return ud;
            }
            // Otherwise, maybe it was the drive curve/edge itself that got selected —
            // match it against an array's stored curve id and components.
            for (int i = 0; i < go.ObjectCount; i++)
            {
                var picked = go.Object(i);
                if (DriveReference.ResolveDriveCurve(picked) == null)
                    continue;
                var d = DriveReference.FromObjRef(picked);
                // Each picked curve triggers a full scan of the document's objects.
                foreach (var obj in Document.Objects)
                {
                    var ud = ArrayCurveAdvancedUserData.TryGet(obj);
                    if (ud == null) continue;
                    if (ud.SelfId != Guid.Empty && ud.SelfId != obj.Id) continue;
                    if (ud.CurveId != d.Id) continue;
                    var comps = DriveReference.DecodeComponents(ud.CurveComponentsEncoded);
                    // A whole-curve pick (no components) matches only arrays stored without
                    // components. Otherwise any stored component equal to the pick's first
                    // component matches: picking edge 3 matches an array stored with edges {2, 3}.
                    if (d.Components.Length == 0 ? comps.Length == 0 : comps.Any(c => c.Equals(d.Components[0])))
                        return ud;
                }
            }
            return null;
        }

        private void handle_escape_key(object s, EventArgs e)
        {
            // Only records the key press; whoever reads m_escape_pressed decides what happens.
            m_escape_pressed = true;
        }

        // ─────────────────────────────────────────────────────────────
        // Grip 清理辅助
        // ─────────────────────────────────────────────────────────────
        private void cleanup_location_grips()
        {
            // Removing a grip from the view interface and nulling its field lets
            // update_location_grips create a fresh grip later. Null checks make repeated calls
            // harmless.
            if (m_start_grip != null) { Document.ViewUserInterface.Remove(m_start_grip); m_start_grip = null; }
            if (m_end_grip != null) { Document.ViewUserInterface.Remove(m_end_grip); m_end_grip = null; }
        }

        private void cleanup_size_grips()
        {
            // Covers every size, offset, rotation, spacing, roll and pitch grip field in turn,
            // with the same remove-then-null pattern as the location grips.
            if (m_start_size_grip != null) { Document.ViewUserInterface.Remove(m_start_size_grip); m_start_size_grip = null; }
            if (m_start_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_start_size_grip_xneg); m_start_size_grip_xneg = null; }
            if (m_start_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_start_size_grip_zpos); m_start_size_grip_zpos = null; }
            if (m_start_size_grip_corner != null) { Document.ViewUserInterface.Remove(m_start_size_grip_corner); m_start_size_grip_corner = null; }
            if (m_end_size_grip != null) { Document.ViewUserInterface.Remove(m_end_size_grip); m_end_size_grip = null; }
            if (m_end_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_end_size_grip_xneg); m_end_size_grip_xneg = null; }
            if (m_end_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_end_size_grip_zpos); m_end_size_grip_zpos = null; }
            if (m_end_size_grip_corner != null) { Document.ViewUserInterface.Remove(m_end_size_grip_corner); m_end_size_grip_corner = null; }
            if (m_mid_size_grip != null) { Document.ViewUserInterface.Remove(m_mid_size_grip); m_mid_size_grip = null; }
            if (m_n_offset_grip != null) { Document.ViewUserInterface.Remove(m_n_offset_grip); m_n_offset_grip = null; }
            if (m_rotation_grip != null) { Document.ViewUserInterface.Remove(m_rotation_grip); m_rotation_grip = null; }
            if (m_spacing_grip != null) { Document.ViewUserInterface.Remove(m_spacing_grip); m_spacing_grip = null; }
            if (m_roll_grip != null) { Document.ViewUserInterface.Remove(m_roll_grip); m_roll_grip = null; }
            if (m_pitch_grip != null) { Document.ViewUserInterface.Remove(m_pitch_grip); m_pitch_grip = null; }
            if (m_mid_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_xneg); m_mid_size_grip_xneg = null; }
            if (m_mid_size_grip_zneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_zneg); m_mid_size_grip_zneg = null; }
        }

        private void update_location_grips()
        {
            if (TargetCurve != null)
            {
                // Notifies listeners of the transforms and recomputes the pivot before the grips
                // are positioned.
                RaisePropertyChanged(nameof(CalculatedTransforms));
                ObjectPivot = ComputeObjectPivot();

                if (m_start_grip == null)
                {
                    // Created once, with callbacks bound to StartLocation. Later calls only move
                    // the grip, and PointAt shows that StartLocation is a parameter on
                    // TargetCurve.
                    m_start_grip = new PointGrip(this, Color.Green, () => StartLocation, v => StartLocation = v);
                    this.Document.ViewUserInterface.Add(m_start_grip, ArrayCurveAdvancedCommand.Instance.Id);
                }
                m_start_grip.GripLocation = TargetCurve.PointAt(StartLocation);

                if (m_end_grip == null)
                {
                    m_end_grip = new PointGrip(this, Color.Red, () => EndLocation, v => EndLocation = v);
                    this.Document.ViewUserInterface.Add(m_end_grip, ArrayCurveAdvancedCommand.Instance.Id);
                }
                m_end_grip.GripLocation = TargetCurve.PointAt(EndLocation);
            }
            else
            {
                cleanup_location_grips();
            }

            // ─── 销毁并隐藏 Spacing Grip ───
            if (m_spacing_grip != null && !SpacingControlEnabled)
            {
                Document.ViewUserInterface.Remove(m_spacing_grip);
                m_spacing_grip = null;
            }
        }

        // ─────────────────────────────────────────────────────────────
        // Factory helpers
        // ─────────────────────────────────────────────────────────────
        private AxisSizeGrip make_size_grip(bool end, Color color,
            Func<double> get, Action<double> set,
            Func<Transform> xf, AxisSizeGrip.AxisDirection dir)
        {
            return new AxisSizeGrip(this, end, color, get, set, xf, dir);
        }

        /// <summary>
        /// Start grips follow the first array transform and end grips the last one. With three
        /// transforms the end uses index 2; with one, both use index 0. With none, both fall back
        /// to identity.
        /// </summary>
        private Transform start_grip_transform()
        {
            if (GripTransforms == null || GripTransforms.Count <= 0)
                return Transform.Identity;
            return GripTransforms[0];
        }

        private Transform end_grip_transform()
        {
            if (GripTransforms == null || GripTransforms.Count <= 0)
                return Transform.Identity;
            return GripTransforms[GripTransforms.Count - 1];
        }

        // Mid grips sit on the mid placement, falling back to the mid span
        // when the placement is not valid.
        private double get_y_start() => YStartSize;
        private void set_y_start(double v) => YStartSize = v;

        private double get_x_start() => XStartSize;
        /// <summary>
        /// A value within RhinoMath.ZeroTolerance of m_min_value is replaced by 1.0, and every
        /// other value passes through. Only the X and Z start and end setters do this; the mid and
        /// Y setters store values as given.
        /// </summary>
        private void set_x_start(double v) => XStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v;

        private double get_x_mid() => XMidSize;
        private void set_x_mid(double v) => XMidSize = v;
        private Transform x_mid_grip_transform()
        {
            // Mid grips use the mid placement transform and fall back to the mid-span transform
            // when that transform is not valid.
            var xf = GetMidPlacementTransform();
            return xf.IsValid ? xf : GetMidSpanTransform();
        }

        private double get_x_end() => XEndSize;
        private void set_x_end(double v) => XEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v;

        // Z 方向
        private double get_z_start() => ZStartSize;
        private void set_z_start(double v) => ZStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v;

        private double get_z_mid() => ZMidSize;
        private void set_z_mid(double v) => ZMidSize = v;
        private Transform z_mid_grip_transform()
        {
            var xf = GetMidPlacementTransform();
            return xf.IsValid ? xf : GetMidSpanTransform();
        }

        private double get_z_end() => ZEndSize;
        private void set_z_end(double v) => ZEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v;

        private double get_y_end() => YEndSize;
        private void set_y_end(double v) => YEndSize = v;

        // Y-start: width at the starting edge.
        private double get_y_start_a() => YStartSize;
        private void set_y_start_a(double v) => YStartSize = v;

        // Y-mid: width at the middle edge.
        private double get_y_mid_a() => YMidSize;
        private void set_y_mid_a(double v) => YMidSize = v;
        private Transform y_mid_a_grip_transform()
        {
            var xf = GetMidPlacementTransform();
            return xf.IsValid ? xf : GetMidSpanTransform();
        }

        private double get_z_mid_a() => YMidSize;
        private void set_z_mid_a(double v) => YMidSize = v;
        private Transform z_mid_a_grip_transform()
        {
            var xf = GetMidPlacementTransform();
            return xf.IsValid ? xf : GetMidSpanTransform();
        }

        // Y-end: width at the ending edge.
        private double get_y_end_a() => YEndSize;
        private void set_y_end_a(double v) => YEndSize = v;

        private double get_n_offset() => OffsetN;
        private void set_n_offset(double v) => OffsetN = v;

        private double get_rotation() => RotationDegrees;
        private void set_rotation(double v) => RotationDegrees = v;

        private double get_spacing() => Spacing;
        private void set_spacing(double v) => Spacing = v;

        private double get_roll() => RollDegrees;
        private void set_roll(double v) => RollDegrees = v;

        private double get_pitch() => PitchDegrees;
        private void set_pitch(double v) => PitchDegrees = v;

        // ─────────────────────────────────────────────────────────────
        // 原生 3D 预览 (Conduit)
        // ─────────────────────────────────────────────────────────────
        public partial class ArrayCurveAdvancedConduit : DisplayConduit
        {
            private readonly RhinoDoc m_doc;
            private readonly DisplayMaterial m_preview_material;
            /// <summary>
            /// UpdateBlocks and UpdateObjects leave at most one of m_instance_definition and
            /// m_rhino_objects non-null.
            /// </summary>
            private InstanceDefinition m_instance_definition;
            private RhinoObject[] m_rhino_objects;
            /// <summary>
            /// Valid curve and point objects of the block definition, or null when it has none.
            /// </summary>
            private RhinoObject[] m_curve_objects;
            public readonly List<Transform> Transforms;
            /// <summary>
            /// Placement of a single picked block instance; identity in every other case.
            /// </summary>
            private Transform m_source_xform = Transform.Identity;
            /// <summary>
            /// One transformed copy of PreviewObject per base transform, rebuilt by
            /// UpdateTransformedMeshes.
            /// </summary>
            private List<Mesh> m_transformed_meshes = new List<Mesh>();

            // Additional target-curve transform sets: a set per extra target curve.
            private readonly List<List<Transform>> m_additional_transform_sets =
                new List<List<Transform>>();

            // Match: pushes pre-computed per-curve transform sets (empty/null clears them).
            public void SetAdditionalTransformSets(List<List<Transform>> sets)
            {
                // Remembers whether extra sets existed before the clear, so that clearing them
                // still triggers a repaint.
                bool had = m_additional_transform_sets.Count > 0;
                m_additional_transform_sets.Clear();
                // Null and empty sets are dropped, so TargetCurveCount counts only curves with
                // transforms. The lists are stored by reference.
                if (sets != null)
                    foreach (var s in sets)
                        if (s != null && s.Count > 0)
                            m_additional_transform_sets.Add(s);
                // Only repaint when there were or are additional sets.
                if (had || m_additional_transform_sets.Count > 0) m_doc.Views.Redraw();
            }

            // Total transform count across the base curve and every additional one.
            public int TotalTransformCount
            {
                get
                {
                    // Example: five base transforms plus extra sets of 3 and 4 give 12.
                    int n = Transforms.Count;
                    foreach (var s in m_additional_transform_sets) n += s.Count;
                    return n;
                }
            }

            // Curves receiving a transformed preview: the base curve (if it has
            // any transforms) plus every additional matched curve.
            public int TargetCurveCount =>
                (Transforms.Count > 0 ? 1 : 0) + m_additional_transform_sets.Count;

            // Bounding box of the pre-arrangement source element, when set explicitly.
            public BoundingBox ObjectBoundingBox { get; set; } = BoundingBox.Unset;

            // Bounding box of just the target curves.
            public BoundingBox TargetCurveBoundingBox { get; set; } = BoundingBox.Unset;

            // Bounding box of the pre-arrangement source element — prefers the
            // explicitly-set ObjectBoundingBox, else falls back to the preview mesh,
            // an instance definition's children, or the picked objects.
            private BoundingBox SourceBaseBoundingBox()
            {
                // Checked in order: the explicit box, the preview mesh, the block definition's
                // children, then the picked objects. If none applies, the result is
                // BoundingBox.Empty, which is not valid.
                var o = ObjectBoundingBox;
                if (o.IsValid) return ObjectBoundingBox;
                if (PreviewObject != null && PreviewObject.IsValid)
                    return PreviewObject.GetBoundingBox(true);
                if (m_instance_definition != null)
                {
                    var b = BoundingBox.Empty;
                    var ch = m_instance_definition.GetObjects();
                    // Boxes are taken in definition coordinates; null children and missing
                    // geometry are skipped.
                    if (ch != null) foreach (var c in ch) { var g = c?.Geometry; if (g != null) b.Union(g.GetBoundingBox(true)); }
                    return b;
                }
                if (m_rhino_objects != null)
                {
                    var b = BoundingBox.Empty;
                    foreach (var obj in m_rhino_objects) { var g = obj?.Geometry; if (g != null) b.Union(g.GetBoundingBox(true)); }
                    return b;
                }
                return BoundingBox.Empty;
            }

            public ArrayCurveAdvancedConduit(RhinoDoc doc)
            {
                m_doc = doc;
                Transforms = new List<Transform>();
                // Preview colour is the current layer background colour at 0.25 transparency.
                m_preview_material = new DisplayMaterial
                {
                    Diffuse = ApplicationSettings.AppearanceSettings.CurrentLayerBackgroundColor,
                    Transparency = 0.25,
                };
            }

            public Mesh PreviewObject { get; set; }
            public bool PreviewContainsNonMeshingObjects { get; set; }

            public void UpdateTransformedMeshes()
            {
                // Always starts from a new list, so stale meshes never survive. With no valid
                // preview mesh the list stays empty, and only base transforms are meshed here.
                m_transformed_meshes = new List<Mesh>();
                if (PreviewObject == null || !PreviewObject.IsValid)
                    return;
                foreach (var xform in Transforms)
                {
                    var mesh = PreviewObject.DuplicateMesh();
                    mesh.Transform(xform);
                    m_transformed_meshes.Add(mesh);
                }
            }

            /// <summary>
            /// Replaces the source with a block definition, copies the given transforms into
            /// Transforms and rebuilds meshes from the current PreviewObject. PreviewObject
            /// therefore has to be set before this call. It also turns the conduit on and redraws.
            /// </summary>
            public void UpdateBlocks(InstanceDefinition instanceDefinition, List<Transform> transforms)
            {
                m_instance_definition = instanceDefinition;
                m_source_xform = Transform.Identity;
                m_curve_objects = FilterCurveObjects(instanceDefinition?.GetObjects());
                m_rhino_objects = null;
                Transforms.Clear();
                if (transforms != null) Transforms.AddRange(transforms);
                UpdateTransformedMeshes();
                if (!Enabled) Enabled = true;
                m_doc.Views.Redraw();
            }

            /// <summary>
            /// Same flow as UpdateBlocks but for picked objects. One exception below is turned into
            /// block mode.
            /// </summary>
            public void UpdateObjects(RhinoObject[] rhinoObjects, List<Transform> transforms)
            {
                m_instance_definition = null;
                m_source_xform = Transform.Identity;
                m_curve_objects = null;

                // A single picked block instance is expanded to its definition's
                // curve objects; the instance's placement is kept in m_source_xform.
                if (rhinoObjects != null && rhinoObjects.Length == 1
                    && rhinoObjects[0] is InstanceObject instObj && instObj.InstanceDefinition != null)
                {
                    m_instance_definition = instObj.InstanceDefinition;
                    m_source_xform = instObj.InstanceXform;
                    m_curve_objects = FilterCurveObjects(m_instance_definition.GetObjects());
                    m_rhino_objects = null;
                }
                else
                {
                    m_rhino_objects = rhinoObjects;
                }

                Transforms.Clear();
                if (transforms != null) Transforms.AddRange(transforms);
                UpdateTransformedMeshes();
                if (!Enabled) Enabled = true;
                m_doc.Views.Redraw();
            }

            // Keeps valid curves and points only; a mixed batch keeps whatever
            // did match rather than rejecting the whole thing outright.
            private static RhinoObject[] FilterCurveObjects(RhinoObject[] objects)
            {
                // Returns null rather than an empty array when nothing matches. An object is
                // either a curve or a point, so it is never added twice.
                if (objects == null || objects.Length == 0) return null;
                var kept = new List<RhinoObject>();
                foreach (var obj in objects)
                {
                    if (obj == null) continue;
                    if (obj.Geometry is Curve c && c.IsValid) kept.Add(obj);
                    if (obj.Geometry is Rhino.Geometry.Point pt && pt.IsValid) kept.Add(obj);
                }
                return kept.Count > 0 ? kept.ToArray() : null;
            }
        }
    }
}
