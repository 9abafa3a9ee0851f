/*
 * Finds the shortest path on a surface between two points, one result per iteration, and can
 * spread the work over threads. In the pre-solve pass, each iteration only reads its inputs into
 * the Results list. In the next pass, the first call solves all collected entries in parallel, and
 * each call then outputs the entry at its own iteration index. When nothing was collected, each
 * call reads and solves its inputs directly. AfterSolveInstance empties Results and resets Solved,
 * so the next solution starts fresh.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Threading.Tasks;


using Rhino;
using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

namespace CurveComponents
{
    public class Component_ShortPath : GH_TaskCapableComponent<Component_ShortPath.SolveResults>
    {
        public Component_ShortPath() : base("Geodesic", "Geodesic", "Construct a surface geodesic between two points.", "Curve", "Spline") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Base surface for geodesic", GH_ParamAccess.item);
            pManager.AddPointParameter("Start", "S", "Start point of geodesic", GH_ParamAccess.item);
            pManager.AddPointParameter("End", "E", "End point of geodesic", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Geodesic", "G", "Surface geodesic", GH_ParamAccess.item);
        }

        /// <summary>
        /// Returns an empty entry with a null Surface when any input is missing or invalid; Solve
        /// then does nothing, and no error is reported for that entry.
        /// </summary>
        private SolveResults NewUnsolvedResults(IGH_DataAccess DA)
        {
            Surface srf;
            Point3d a, b;
            {
                GH_Surface srfc = null;
                if (!DA.GetData(0, ref srfc) || srfc == null) return new SolveResults { };
                srf = srfc.Face;
            }
            {
                GH_Point pt = null;
                if (!DA.GetData(1, ref pt) || pt == null || !pt.IsValid) return new SolveResults { };
                a = pt.Value;
            }
            {
                GH_Point pt = null;
                if (!DA.GetData(2, ref pt) || pt == null || !pt.IsValid) return new SolveResults { };
                b = pt.Value;
            }

            return new SolveResults
            {
                Surface = srf,
                A = a,
                B = b,
            };
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InPreSolve)
            {
                Results.Add(NewUnsolvedResults(DA));
                return;
            }
            var result = new SolveResults { };
            // No threading
            if (Results.Count == 0)
            {
                result = NewUnsolvedResults(DA);
                result.Solve();
            }
            // Threading
            else
            {
                // Solved makes the parallel pass run once per solution: the first solve-pass call
                // does all the work, and later calls only read their finished entry.
                if (!Solved)
                {
                    Solved = true;
                    try
                    {
                        // Partitioner splits the index range into blocks, so each entry is handled
                        // by exactly one block and written only at its own index.
                        Parallel.ForEach(
                            Partitioner.Create(0, Results.Count),
                            new ParallelOptions { CancellationToken = CancelToken },
                            (Tuple<int, int> range, ParallelLoopState ls) =>
                            {
                                for (int k = range.Item1; k < range.Item2 && !CancelToken.IsCancellationRequested; k++)
                                {
                                    var r = Results[k];
                                    r.Solve();
                                    // SolveResults is a struct, so Solve changes only the local
                                    // copy r; writing it back is what stores the geodesic in the
                                    // list.
                                    Results[k] = r;
                                }
                            }
                        );
                    }
                    catch (OperationCanceledException)
                    {
                        // Entries not reached before the cancel stay unsolved and give no geodesic.
                    }
                }
                // Iteration k reads the entry that the pre-solve pass added at position k, which
                // relies on both passes visiting iterations in the same order.
                result = Results[DA.Iteration];
            }

            // An entry with a surface but no geodesic is reported as an error; this covers a
            // failed projection, a failed path and an entry skipped by a cancelled run.
            if (result.Surface != null && result.Geodesic is null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Geodesic solution failed");
            }

            DA.SetData(0, result.Geodesic);
        }


        protected override void AfterSolveInstance()
        {
            base.AfterSolveInstance();
            Results.Clear();
            Solved = false;
        }
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{CE5963B4-1CEA-4f71-ACD2-A3C28AB85662}");

        protected override System.Drawing.Bitmap Icon => CurveComponents.Properties.Resources.ShortPath_24x24;

        /// <summary>
        /// Holds one entry per iteration; it is filled during pre-solve and cleared after each
        /// solution.
        /// </summary>
        private readonly List<SolveResults> Results = new List<SolveResults>{  };

        private bool Solved;

        public struct SolveResults
        {
            public Surface Surface;
            public Point3d A, B;
            public Curve Geodesic;

            /// <summary>
            /// Projects A and B to their closest surface parameters and joins those {uv} points
            /// with the surface's shortest path at document tolerance; if either projection fails,
            /// Geodesic stays null.
            /// </summary>
            internal void Solve()
            {
                if (Surface is Surface srf && srf.ClosestPoint(A, out double u0, out double v0) && srf.ClosestPoint(B, out double u1, out double v1))
                {
                    Geodesic = srf.ShortPath(new Point2d(u0, v0), new Point2d(u1, v1), DocumentTolerance());
                }
            }
        }
    }

}
