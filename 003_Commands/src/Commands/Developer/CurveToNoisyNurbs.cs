/*
 * Provides two hidden developer commands. The first asks for a surface and converts a copy of it
 * to NURBS. Where a side's edge control points already lie within a tiny tolerance of one another,
 * it collapses them onto their centroid to form an exact pole. It can also zero coordinates of
 * control points lying near the world planes, then adds the result back to the document. The
 * second reads the active document's object table by several first, last and index routes and
 * prints each object id. NurbsExt lets the pole code count control points along either parameter
 * direction from a single 0 or 1 index.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System.Collections.Generic;
using System.Linq;
using Commands.Commands;

namespace Commands.Commands.Developer
{
    static class NurbsExt
    {
        /// <summary>
        /// Direction 0 gives the U count; any other value gives the V count.
        /// </summary>
        internal static int CVCount(this NurbsSurface srf, int dir)
        {
            return dir != 0 ? srf.Points.CountV : srf.Points.CountU ;
        }
    }
    
    [CommandStyle(Style.Hidden)]
    public class TestFixNoisyPoles : Command
    {
        public override string EnglishName => "testFixNoisyPoles";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            // Each bool holds the value used after the loop and changes only when its option is
            // picked; the toggle shows it at the prompt.
            bool delete_input_object = true;
            var toggle_delete_input_object = new OptionToggle(delete_input_object, "No", "Yes");

            bool snap_xy = false;
            var toggle_snap_xy = new OptionToggle(snap_xy, "No", "Yes");

            bool snap_yz = false;
            var toggle_snap_yz = new OptionToggle(snap_yz, "No", "Yes");

            bool snap_zx = false;
            var toggle_snap_zx = new OptionToggle(snap_zx, "No", "Yes");

            Rhino.Geometry.NurbsSurface ns = null;
            Rhino.DocObjects.ObjRef obj_ref= null;
            // The first stage prompts with a GetObject for a surface; once one is accepted, later
            // passes use a GetOption so the toggles can still be changed. A new getter is built on
            // every pass, so the options are added again each time.
            while (true)
            {
                Rhino.Input.Custom.GetBaseClass gs = null;
                Rhino.Input.Custom.GetOption go = null;
                Rhino.Input.Custom.GetObject gc = null;
                if (null != ns)
                    gs = go = new Rhino.Input.Custom.GetOption();
                else
                    gs = gc = new Rhino.Input.Custom.GetObject();

                // Enter is accepted only once a surface is held, and it ends the loop through the
                // Nothing result.
                gs.AcceptNothing(null != ns);

                const string delete_input_object_opt_name = "DeleteInput";
                var opt_delete_input_object_index = gs.AddOptionToggle(delete_input_object_opt_name, ref toggle_delete_input_object);

                const string snap_xy_opt_name = "XYPlaneSnap";
                var opt_snap_xy_index = gs.AddOptionToggle(snap_xy_opt_name, ref toggle_snap_xy);

                const string snap_yz_y_opt_name = "YZPlaneSnap";
                var opt_snap_yz_index = gs.AddOptionToggle(snap_yz_y_opt_name, ref toggle_snap_yz);

                const string snap_zx_opt_name = "ZXPlaneSnap";
                var opt_snap_zx_index = gs.AddOptionToggle(snap_zx_opt_name, ref toggle_snap_zx);

                gs.SetCommandPrompt(ns == null ? "Select surface:" : "Press Enter when done:");

                Rhino.Input.GetResult get_rc;
                if (null != ns)
                    get_rc = go.Get();
                else
                {
                    gc.GeometryFilter = Rhino.DocObjects.ObjectType.Surface;
                    get_rc = gc.Get();
                }

                if (get_rc == Rhino.Input.GetResult.Option)
                {
                    if (gs.Option().Index == opt_snap_xy_index)
                        snap_xy = toggle_snap_xy.CurrentValue;
                    else if (gs.Option().Index == opt_snap_yz_index)
                        snap_yz = toggle_snap_yz.CurrentValue;
                    else if (gs.Option().Index == opt_snap_zx_index)
                        snap_zx = toggle_snap_zx.CurrentValue;
                    else if (gs.Option().Index == opt_delete_input_object_index)
                        delete_input_object = toggle_delete_input_object.CurrentValue;
                    // Re-prompts at the same stage, since picking an option never selects
                    // geometry.
                    continue;
                }
                else if (get_rc == Rhino.Input.GetResult.Cancel)
                    return Rhino.Commands.Result.Nothing;
                else if (get_rc == Rhino.Input.GetResult.Nothing)
                    break;

                if (null == ns)
                {
                    // Get existing surface
                    if (get_rc != Rhino.Input.GetResult.Object || gc.ObjectCount != 1)
                        return Rhino.Commands.Result.Cancel;
                    obj_ref = gc.Object(0);
                    if (null != obj_ref)
                    {
                        Rhino.Geometry.Surface srf = obj_ref.Surface();
                        // HasNurbsForm returns an int, and nonzero means a NURBS form exists. The
                        // duplicate is what gets edited, not the document's own geometry.
                        if (srf.HasNurbsForm() != 0)
                            ns = ((Rhino.Geometry.Surface)srf.Duplicate()).ToNurbsSurface();
                    }

                    if (null != ns)
                        continue; // input is valid, set options or press Enter
                    Rhino.RhinoApp.WriteLine("The surface must have a NURBS form.");
                    // ns is still null, so the next pass asks for a surface again.
                    continue; // input is invalid, try again
                }
            }

            if (null == ns)
            {
                Rhino.RhinoApp.WriteLine("Error converting surface to a Nurbs surface.");
                return Result.Nothing;
            }

            // Save some input properties to transfer to output object
            bool grips_on = obj_ref.Object().GripsOn;
            // Tolerances are fractions of the model tolerance; with 0.01 the pole, distance and
            // snap tolerances are 0.0005, 0.001 and 0.0005.
            double model_abs_tol = doc?.ModelAbsoluteTolerance ?? 1e-4;
            // The bool result is not used; the surface is added whether or not any pole changed.
            FixNoisyPoles(ns, 0.05 * model_abs_tol, 0.1 * model_abs_tol, 0.05 * model_abs_tol, snap_xy, snap_yz, snap_zx);

            // Add fixed object and delete input object
            Rhino.DocObjects.ObjectAttributes attributes = null;
            Rhino.Display.VisualAnalysisMode[] visual_analysis_modes = null;
            // Attributes and analysis modes are read before the delete so they can be copied to
            // the new object. When the input is kept, attributes stays null and the new object
            // gets default attributes.
            if (delete_input_object && null != obj_ref)
            {
                // Modify fixed object
                attributes = obj_ref.Object().Attributes;
                attributes.ColorSource = ObjectColorSource.ColorFromLayer;
                visual_analysis_modes = obj_ref.Object().GetActiveVisualAnalysisModes();

                doc.Objects.Delete(obj_ref.Object());
            }

            if (null != ns)
            {
                var obj_id = doc.Objects.Add(ns, attributes);
                var rh_obj = doc.Objects.FindId(obj_id);
                if (null != rh_obj)
                {
                    // Grips are turned on only if the input had them on.
                    if (grips_on)
                        rh_obj.GripsOn = grips_on;
                    if (null != visual_analysis_modes)
                        for (int i = 0; i < visual_analysis_modes.Length; i++)
                            rh_obj.EnableVisualAnalysisMode(visual_analysis_modes[i], true);
                }
            }

            return Rhino.Commands.Result.Success;
        }

        /// <summary>
        /// dir picks which index is fixed to a boundary row and end picks the first or last row.
        /// The method returns true only after the spread check and both checks on the neighbouring
        /// row pass and the edge has been rewritten.
        /// </summary>
        private static bool FixNoisyPole(NurbsSurface srf, int dir, int end, double pole_tol, double dist_tol)
        {
            if (dir != 0) dir = 1;
            if (end != 0) end = 1;

            // metric (Max) = max distance of the pole CVs from their centroid
            double maximum_distance = 0.0;
            var centroid = Point3d.Origin;
            {
                var cv_count = srf.CVCount(1 - dir);
                var _cvs = new List<Point3d>(cv_count);

                var srf_dir = new int[2];
                // Fixes the boundary row and lets the other index walk along the edge; for dir 0,
                // end 1 and a U count of 5, u stays 4 while v runs over every V index.
                srf_dir[dir] = end != 0 ? srf.CVCount(dir) - 1 : 0;

                for (int i = 0; i < cv_count; i++)
                {
                    srf_dir[1 - dir] = i;
                    Point3d pt;
                    srf.Points.GetPoint(srf_dir[0], srf_dir[1], out pt);
                    _cvs.Add(pt);
                    centroid += pt;
                }

                centroid /= (double)cv_count;
                for (int i = 0; i < cv_count; i++)
                {
                    double d = _cvs[i].DistanceTo(centroid);
                    if (d > maximum_distance)
                        maximum_distance = d;
                }
                // With pole_tol 0.0005, any edge point more than 0.00025 from the centroid means
                // the edge is a real curve rather than a noisy pole, and it is left untouched.
                if (maximum_distance > 0.5 * pole_tol)
                    return false;
            }

            var pole_points = new List<Point3d>(srf.CVCount(1 - dir));
            double sum_pole_points = 0.0;

            {
                var srf_dir = new int[2];
                // Checks the row next to the edge (index 1 or count minus 2). If any of its points
                // lies within dist_tol of the centroid, collapsing would fold the surface, so the
                // edge is refused.
                srf_dir[dir] = end != 0 ? srf.CVCount(dir) - 2 : 1;
                for (int i = 0; i < srf.CVCount(1 - dir); i++)
                {
                    srf_dir[1 - dir] = i;
                    Point3d pt;
                    srf.Points.GetPoint(srf_dir[0], srf_dir[1], out pt);
                    pole_points.Add(pt);
                    if (pt.DistanceTo(centroid) < dist_tol)
                        return false;

                    if (i != 0)
                        sum_pole_points += pt.DistanceTo(pole_points[i - 1]);
                }
            }
            // The neighbouring row's polyline length must reach 5 times dist_tol; with dist_tol
            // 0.001 a row shorter than 0.005 is refused as itself degenerate.
            if (sum_pole_points < 5.0 * dist_tol)
                return false;

            {
                var srf_dir = new int[2];
                srf_dir[dir] = end != 0 ? srf.CVCount(dir) - 1 : 0;
                for (int i = 0; i < srf.CVCount(1 - dir); i++)
                {
                    srf_dir[1 - dir] = i;
                    // Every edge point is moved onto the same centroid. The point's existing
                    // weight is read, the centroid is scaled by it, and the weight is written
                    // back.
                    var weight = srf.IsRational ? srf.Points.GetWeight(srf_dir[0], srf_dir[1]) : 1.0;
                    var pt = centroid * weight;
                    srf.Points.SetPoint(srf_dir[0], srf_dir[1], pt);
                    if (srf.IsRational) srf.Points.SetWeight(srf_dir[0], srf_dir[1], weight);
                }
            }

            return true;
        }

        bool FixNoisyPoles(NurbsSurface NS, double pole_tol, double dist_tol, double snap_tol, bool snapXY, bool snapYZ, bool snapZX)
        {
            // Clamps pole_tol to at least SqrtEpsilon and dist_tol to at least pole_tol, so
            // near-zero model tolerances still give usable checks.
            if (pole_tol < RhinoMath.SqrtEpsilon) pole_tol = RhinoMath.SqrtEpsilon;
            if (dist_tol < pole_tol) dist_tol = pole_tol;

            if (null == NS || !NS.IsValid)
                return false;

            bool rc = false;

            // i walks the four sides in Surface.IsSingular order. i=0 maps to dir 1, end 0 (the
            // v=0 row), i=1 to dir 0, end 1 (the last u row), i=2 to the last v row and i=3 to the
            // u=0 row.
            for (int i = 0; i < 4; i++)
            {
                Surface srf = NS;

                // Sides that are already singular need no fix, and a closed direction has no
                // boundary row to collapse.
                if (srf.IsSingular(i))
                    continue;

                int dir = (i % 2 != 0) ? 0 : 1;
                int end = (i == 0 || i == 3) ? 0 : 1;

                if (srf.IsClosed(dir))
                    continue;

                // rc becomes true if at least one side was collapsed.
                if (FixNoisyPole(NS, dir, end, pole_tol, dist_tol))
                    rc = true;
            }

            // Apply snap points
            {
                // Snapping runs over every control point whether or not any pole was fixed. Each
                // enabled plane is tested separately, so a point near two planes gets both
                // coordinates zeroed; with snap_tol 0.0005 and YZ on, (0.0003, 5, 2) becomes (0,
                // 5, 2).
                for (int i = 0; i < NS.Points.CountU; i++)
                {
                    for (int j = 0; j < NS.Points.CountV; j++)
                    {
                        Point3d snapped_pt;
                        NS.Points.GetPoint(i, j, out snapped_pt);
                        // The weight is read so the point can be written back scaled by it with
                        // its weight unchanged, as in the pole collapse.
                        var weight = NS.IsRational ? NS.Points.GetWeight(i, j) : 1.0;
                        if (snapYZ && System.Math.Abs(Plane.WorldYZ.DistanceTo(snapped_pt)) < snap_tol)
                        {
                            snapped_pt.X = 0.0;
                        }
                        if (snapZX && System.Math.Abs(Plane.WorldZX.DistanceTo(snapped_pt)) < snap_tol)
                        {
                            snapped_pt.Y = 0.0;
                        }
                        if (snapXY && System.Math.Abs(Plane.WorldXY.DistanceTo(snapped_pt)) < snap_tol)
                        {
                            snapped_pt.Z = 0.0;
                        }
                        var pt = snapped_pt * weight;
                        NS.Points.SetPoint(i, j, pt);
                        if (NS.IsRational)
                            NS.Points.SetWeight(i, j, weight);
                    }
                }
            }

            return rc;
        }
    }
    
    [CommandStyle(Style.Hidden)]
    public class TestJalveTia : Command
    {
        public override string EnglishName => "TestJalveTia";

        /// <summary>
        /// Returns null for a null or empty source. An IList is read by index; any other sequence
        /// is read through one MoveNext on its enumerator.
        /// </summary>
        public RhinoObject GetFirst(IEnumerable<RhinoObject> source)
        {
            if (source == null)
            {
                return null;
            }

            IList<RhinoObject> list = source as IList<RhinoObject>;
            if (list != null)
            {
                if (list.Count > 0)
                {
                    return list[0];
                }
            }
            else
            {
                using (IEnumerator<RhinoObject> enumerator = source.GetEnumerator())
                {
                    if (enumerator.MoveNext())
                    {
                        return enumerator.Current;
                    }
                }
            }
            return null;
        }

       protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Reads both the active document's table and the table of the doc passed to the
            // command, so the access routes can be compared on each.
            RhinoDoc active_doc = RhinoDoc.ActiveDoc;
            Rhino.DocObjects.Tables.ObjectTable active_objects = active_doc.Objects;
            Rhino.DocObjects.Tables.ObjectTable command_doc_objects = doc.Objects;
            int objects_count = active_objects.Count;

            // Writes every object id first, so the objects returned by the routes below can be
            // matched by position.
            foreach (var object_itr in active_objects)
            {
                RhinoApp.WriteLine($"{object_itr.Id}");
            }

            // Test 1 - First object in the table, through IList<T> or the enumerator
            var l1 = GetFirst(active_objects);

            // Test 2 - Enumerable implementation of first via extension
            var l2 = command_doc_objects.First();

            // Test 3 - Enumerable implementation of first via extension
            var l3 = RhinoDoc.ActiveDoc.Objects.First();

            // Test 4 - Third object in the table
            // IList<T>
            var l4 = ((IList<RhinoObject>)doc.Objects)[2];

            // Test 5 - Enumerable implementation of Last via extension
            var l5 = doc.Objects.Last();

            return Result.Success;
        }
    }
}
