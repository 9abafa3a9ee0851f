/*
 * A Grasshopper component that adjusts curve A so that one of its ends meets curve B at a chosen
 * continuity, using Curve.CreateMatchCurve. SolveInstance clamps both integer inputs to 0..2, maps
 * the first to a BlendContinuity and the second to a PreserveEnd option for the far end of A. It
 * then compares the four distances between the ends of A and the ends of B to decide which end of
 * each curve faces the other, and passes those choices as reverse flags. Only the first curve
 * returned by the match is output.
 */
using System;

using Grasshopper.Kernel;
using Rhino.Geometry;

using Parameters = Grasshopper.Kernel.Parameters;

namespace CurveComponents
{
    public class Component_MatchCurve : GH_Component
    {
        public Component_MatchCurve()
          : base("Match Curve", "MatchCrv", "Match two curves.", "Curve", "Spline")
        { }

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{282BF4EB-668A-4A2C-81AF-2432AC863DDD}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.MatchCurve_24x24;

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve A", "A", "Curve to adjust.", GH_ParamAccess.item);
            pManager.AddCurveParameter("Curve B", "B", "Curve to match", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Continuity", "C", "Continuity of match", GH_ParamAccess.item, 2);
            pManager.AddIntegerParameter("End", "E", "End continuity to preserve", GH_ParamAccess.item, 1);
            var param = pManager[2] as Parameters.Param_Integer;
            if (param != null)
            {
                param.AddNamedValue("G0 - Position", 0);
                param.AddNamedValue("G1 - Tangency", 1);
                param.AddNamedValue("G2 - Curvature", 2);
            }

            var param2 = pManager[3] as Parameters.Param_Integer;
            if (param2 != null)
            {
                param2.AddNamedValue("G0 - Position", 0);
                param2.AddNamedValue("G1 - Tangency", 1);
                param2.AddNamedValue("G2 - Curvature", 2);
            }
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Match", "M", "Matched curve", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Collect input parameters
            Curve crvA = null, crvB = null;
            // These -1 values are only initial; each read either overwrites them or returns before
            // they are used.
            int continuity = -1, end = -1;
            if (!DA.GetData(0, ref crvA)) return;
            if (!DA.GetData(1, ref crvB)) return;
            if (!DA.GetData(2, ref continuity)) return;
            if (!DA.GetData(3, ref end)) return;

            //Check con: continuity
            if (continuity < 0)
            {
                // Out-of-range continuity is clamped, e.g. 3 becomes G2 and -1 becomes G0.
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid continuity, G0 assumed");
                continuity = 0;
            }
            else if (continuity > 2)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid continuity, G2 assumed");
                continuity = 2;
            }

            var bc = BlendContinuity.Position;
            if (continuity == 0) bc = BlendContinuity.Position;
            if (continuity == 1) bc = BlendContinuity.Tangency;
            if (continuity == 2) bc = BlendContinuity.Curvature;

            //Check conditions, end
            if (end < 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid end continuity, G0 assumed");
                end = 0;
            }
            else if (end > 2)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid end continuity, G2 assumed");
                end = 2;
            }

            // End 0 preserves position, 1 tangency and 2 curvature at the other end of the adjusted curve.
            var ec = PreserveEnd.Position;
            if (end == 0) ec = PreserveEnd.Position;
            if (end == 1) ec = PreserveEnd.Tangency;
            if (end == 2) ec = PreserveEnd.Curvature;

            //Figure out which ends are closest together
            Point3d StartA = crvA.PointAtStart, EndA = crvA.PointAtEnd;
            Point3d StartB = crvB.PointAtStart, EndB = crvB.PointAtEnd;

            // Four distances, one for each pairing of an end of A with an end of B.
            double dSASB = StartA.DistanceTo(StartB), dSAEB = StartA.DistanceTo(EndB);
            double dEASB = EndA.DistanceTo(StartB), dEAEB = EndA.DistanceTo(EndB);

            // Curve A is reversed when its start, not its end, is nearer to some end of B.
            bool reverse_a = Math.Min(dSASB, dSAEB) < Math.Min(dEASB, dEAEB);
            // A strict comparison is used, so ties leave a curve unreversed. Example: start of A
            // is 10 and 12 from the start and end of B, end of A is 1 and 9; reverse_a compares 10
            // < 1 (false) and reverse_b compares 9 < 1 (false), so A's end is matched to B's start
            // as given.
            bool reverse_b = Math.Min(dSAEB, dEAEB) < Math.Min(dSASB, dEASB);

            // Do it!
            Curve[] match = Curve.CreateMatchCurve(crvA, reverse_a, bc, crvB, reverse_b, ec, false);

            // A failed match adds no runtime message; the output is simply left empty.
            if (match == null || match.Length == 0) return;

            DA.SetData(0, match[0]);
        }
    }
}
