/*
 * Splits a curve at a list of parameters. It also provides static helpers that find where a curve
 * meets Breps and test whether a segment lies inside solid Breps. SolveInstance uses the same
 * two-pass pattern as the other task-capable components: it queues Compute in pre-solve, then
 * collects the result or computes inline. Before splitting, Compute discards parameters outside
 * the curve domain. IntersectCurveBrep and IntersectCurveBreps return ascending parameter arrays.
 * IsSegmentInBrep judges a whole segment by its midpoint.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper;
using Grasshopper.Kernel;

using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace CurveComponents
{
    public class Component_ShatterCurve : GH_TaskCapableComponent<Component_ShatterCurve.SolveResults>
    {
        public Component_ShatterCurve()
          : base("Shatter", "Shatter",
              "Shatter a curve into segments.",
              "Curve", "Division")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to trim", GH_ParamAccess.item);
            pManager.AddNumberParameter("Parameters", "t", "Parameters to split at", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Segments", "S", "Shattered remains", GH_ParamAccess.list);
        }

        public class SolveResults
        {
            public Curve[] Segments { get; set; }
        }

        private SolveResults Compute(Curve crv, List<double> ts)
        {
            // An empty parameter list returns null, and that leaves the output unset.
            if (ts.Count == 0)
                return null;

            {
                double t0 = crv.Domain.Min;
                double t1 = crv.Domain.Max;

                // The list is owned by this solve and is filtered in place. Both comparisons are
                // strict, so the domain ends themselves are kept. With domain [0,10], {-1, 3, 10,
                // 12} becomes {3, 10}.
                ts.RemoveAll(d => d < t0 || d > t1);
            }

            var segments = ShatterCurve(crv, ts);

            // The error is reported, but a SolveResults is still returned, with null or empty
            // Segments.
            if (segments is null || segments.Length == 0)
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve shattering failed");

            return new SolveResults
            {
                Segments = segments
            };
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InPreSolve)
            {
                Curve crv = null;
                var ts = new List<double>();
                System.Threading.Tasks.Task<SolveResults> task = null;

                if (DA.GetData(0, ref crv) && DA.GetDataList(1, ts))
                {
                    task = System.Threading.Tasks.Task.Run(() => { return Compute(crv, ts); }, CancelToken);
                }

                // One task is added per iteration, and it is null when either input is missing.
                TaskList.Add(task);
                return;
            }

            if (!GetSolveResults(DA, out SolveResults results))
            {
                Curve crv = null;
                var ts = new List<double>();

                if (!DA.GetData(0, ref crv)) return;
                if (!DA.GetDataList(1, ts)) return;

                results = Compute(crv, ts);
            }

            if (results is not null)
            {
                DA.SetDataList(0, results.Segments);
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.primary;
        public override Guid ComponentGuid => new Guid("{2AD2A4D4-3DE1-42f6-A4B8-F71835F35710}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.ShatterCurve_24x24;

        public static double[] IntersectCurveBrep(Curve crv, Brep brp)
        {
            // The events are parameters on the curve. A null array becomes an empty one, so
            // callers can always read Length.
            Intersection.CurveBrep(crv, brp, GH_Component.DocumentTolerance(), GH_Component.DocumentAngleTolerance(), out var events);

            if (events is null)
                return new double[0];

            // The events are sorted ascending so they can be used directly as split parameters.
            Array.Sort(events);

            return events;
        }

        public static double[] IntersectCurveBreps(Curve crv, IEnumerable<Brep> breps)
        {
            return IntersectCurveBreps(crv, new List<Brep>(breps), false);
        }

        /// <summary>
        /// Runs sequentially unless usingTasks is set and there are at least two Breps, in which
        /// case each Brep gets its own task. Either way, results are gathered in Brep order, merged
        /// into one array and sorted. Duplicate parameters from different Breps are kept. For
        /// example, {3, 7} and {5} give {3, 5, 7}.
        /// </summary>
        public static double[] IntersectCurveBreps(Curve crv, List<Brep> breps, bool usingTasks)
        {
            var tempList = new List<double[]>();
            int totalCount = 0;

            if (usingTasks == false || breps.Count < 2)
            {
                foreach (var brp in breps)
                {
                    var ts = IntersectCurveBrep(crv, brp);

                    if (ts.Length > 0)
                    {
                        tempList.Add(ts);
                        totalCount += ts.Length;
                    }
                }
            }
            else
            {
                int count = breps.Count;
                var tasks = new System.Threading.Tasks.Task<double[]>[count];

                for (int i = 0; i < count; i++)
                {
                    // The Brep is copied into a per-iteration local because the lambda would
                    // otherwise capture the shared loop variable i and could read a later index.
                    var brp = breps[i];

                    tasks[i] = System.Threading.Tasks.Task.Run(() => { return IntersectCurveBrep(crv, brp); });
                }

                for (int i = 0; i < count; i++)
                {
                    // Result blocks until that Brep's task finishes.
                    var ts = tasks[i].Result;

                    if (ts.Length > 0)
                    {
                        tempList.Add(ts);
                        totalCount += ts.Length;
                    }
                }
            }

            // totalCount counts only non-empty results, so the merged array is sized exactly.
            var events = new double[totalCount];
            int index = 0;

            foreach (var list in tempList)
            {
                Array.Copy(list, 0, events, index, list.Length);

                index += list.Length;
            }

            Array.Sort(events);

            return events;
        }

        /// <summary>
        /// A null curve gives an empty array, and null parameters give a copy of the whole curve.
        /// Otherwise Curve.Split does the work.
        /// </summary>
        public static Curve[] ShatterCurve(Curve crv, IEnumerable<double> ts)
        {
            if (crv is null)
                return new Curve[0];

            if (ts is null)
                return new[] { crv.DuplicateCurve() };

            return crv.Split(ts);
        }

        /// <summary>
        /// Only the point at the domain midpoint is tested. That point speaks for the whole segment
        /// only when the segment does not cross the Brep's surface, as with segments cut at the
        /// Brep's intersection parameters. Open Breps always give false.
        /// </summary>
        public static bool IsSegmentInBrep(Curve crv, Brep brp)
        {
            if (crv is null)
                return false;

            if (brp is null)
                return false;

            if (!brp.IsSolid)
                return false;

            var testPoint = crv.PointAt(crv.Domain.Mid);

            // With strictlyIn set to false, a midpoint that lies on the Brep's surface within
            // tolerance counts as inside.
            return brp.IsPointInside(testPoint, GH_Component.DocumentTolerance(), false);
        }

        /// <summary>
        /// Returns true as soon as any Brep in the list contains the segment, and false for an
        /// empty list.
        /// </summary>
        public static bool IsSegmentInBrep(Curve crv, List<Brep> brp)
        {
            if (crv is null)
                return false;

            if (brp is null)
                return false;

            foreach (var brep in brp)
            {
                if (IsSegmentInBrep(crv, brep))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
