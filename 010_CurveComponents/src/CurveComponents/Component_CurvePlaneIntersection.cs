/*
 * Finds where a curve crosses or overlaps a plane, and outputs three index-aligned lists: the
 * points, the curve parameters and the uv coordinates on the plane. SolveInstance runs in two
 * passes when tasks are enabled. The pre-solve pass reads the inputs and queues Compute on a
 * background task. The second pass collects that result, or reads the inputs again and computes
 * inline. Compute skips a last event that lands on the seam of a closed curve at the same spot as
 * the first event. An overlap event adds two entries, one for each end of the overlap.
 */
using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;

using Rhino;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace CurveComponents
{
    public class Component_CurvePlaneIntersection : GH_TaskCapableComponent<Component_CurvePlaneIntersection.SolveResults>
    {
        public Component_CurvePlaneIntersection()
          : base("Curve | Plane", "PCX",
              "Solve intersection events for a curve and a plane.",
              "Intersect", "Mathematical")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Base curve", GH_ParamAccess.item);
            pManager.AddPlaneParameter("Plane", "P", "Intersection plane", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Intersection events", GH_ParamAccess.list);
            pManager.AddNumberParameter("Params C", "t", "Parameters {t} on curve", GH_ParamAccess.list);
            pManager.AddPointParameter("Params P", "uv", "Parameters {uv} on plane", GH_ParamAccess.list);

            // Output 2 holds plane-space (u, v, 0) coordinates rather than world positions, so its
            // preview is hidden.
            pManager.HideParameter(2);
        }

        /// <summary>
        /// One solve's output; entry i of each list describes the same intersection event.
        /// </summary>
        public class SolveResults
        {
            public List<double> Params { get; set; }
            public List<Point3d> Points { get; set; }
            public List<Point3d> Uvs { get; set; }
        }

        private SolveResults Compute(Curve crv, Plane plane)
        {
            var intersection = Intersection.CurvePlane(crv, plane, GH_Component.DocumentTolerance());

            // Both a null result and an empty one end in null, which leaves every output unset.
            if (intersection is null)
                return null;

            int? count = intersection.Count;

            if (count == 0)
                return null;

            // Count only sets the starting capacity: overlaps add two entries each, and a skipped
            // seam event adds none.
            var tList = new List<double>(count.Value);
            var ptList = new List<Point3d>(count.Value);
            var uvList = new List<Point3d>(count.Value);

            for (int i = 0; i < count; i++)
            {
                // Only the last of two or more events is tested. On a closed curve with domain [0,
                // 2π], events at t=0 and t=2π are the same point, so the one at 2π is dropped.
                if (i > 0 && i == count - 1 && AreParametersOnSeam(
                    crv, intersection[0].ParameterA, intersection[i].ParameterA))
                {
                    continue;
                }

                // PointB is the event on the plane; its plane parameters are stored as a point
                // with z=0 to fit a point output.
                plane.ClosestParameter(intersection[i].PointB, out double u, out double v);
                tList.Add(intersection[i].ParameterA);
                ptList.Add(intersection[i].PointA);
                uvList.Add(new Point3d(u, v, 0));

                // For an overlap, the far end is added as well, with its curve parameter taken
                // from OverlapA.T1 and its point from PointA2.
                if (intersection[i].IsOverlap)
                {
                    plane.ClosestParameter(intersection[i].PointB2, out u, out v);
                    tList.Add(intersection[i].OverlapA.T1);
                    ptList.Add(intersection[i].PointA2);
                    uvList.Add(new Point3d(u, v, 0));
                }
            }

            return new SolveResults
            {
                Points = ptList,
                Params = tList,
                Uvs = uvList
            };
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Exactly one task is added per iteration, and it is null when an input is missing, so
            // each later pass can find its own result.
            if (InPreSolve)
            {
                Curve crv = null;
                var plane = Plane.Unset;
                System.Threading.Tasks.Task<SolveResults> task = null;

                if (DA.GetData(0, ref crv) && DA.GetData(1, ref plane))
                {
                    task = System.Threading.Tasks.Task.Run(() => { return Compute(crv, plane); }, CancelToken);
                }

                TaskList.Add(task);
                return;
            }

            // When no task result exists, the same computation runs inline.
            if (!GetSolveResults(DA, out SolveResults results))
            {
                Curve crv = null;
                var plane = Plane.Unset;

                if (!DA.GetData(0, ref crv)) return;
                if (!DA.GetData(1, ref plane)) return;

                results = Compute(crv, plane);
            }

            if (results != null)
            {
                DA.SetDataList(0, results.Points);
                DA.SetDataList(1, results.Params);
                DA.SetDataList(2, results.Uvs);
            }
        }

        /// <summary>
        /// Returns true only for a closed curve where both parameters are within ZeroTolerance of
        /// either domain end. With domain [0,1], the pair (0, 1) gives d0=0 and d1=0, so true. The
        /// pair (0, 0.5) gives d1=0.5, so false.
        /// </summary>
        public static bool AreParametersOnSeam(Curve curve, double t0, double t1)
        {
            if (!curve.IsClosed)
                return false;

            var dom = curve.Domain;
            double d0 = Math.Min(Math.Abs(dom.T0 - t0), Math.Abs(dom.T1 - t0));
            double d1 = Math.Min(Math.Abs(dom.T0 - t1), Math.Abs(dom.T1 - t1));

            if (d0 > RhinoMath.ZeroTolerance)
                return false;

            if (d1 > RhinoMath.ZeroTolerance)
                return false;

            return true;
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{B7C12ED1-B09A-4e15-996F-3FA9F3F16B1C}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.CurvePlaneIntersection_24x24;
    }
}
