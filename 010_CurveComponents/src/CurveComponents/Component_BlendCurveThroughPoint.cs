using System;
using System.Linq;
using GH_IO.Serialization;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;

namespace CurveComponents
{
    public class Component_BlendCurveThroughPoint : GH_Component
    {
        /// <summary>
        /// Number of trial blend factors per pass; each pass narrows the range to two sample
        /// spacings around the best one.
        /// </summary>
        private const int SampleDensity = 15;

        public Component_BlendCurveThroughPoint()
          : base("Blend Curve Pt", "BlendCPt", "Create a blend curve between two curves that intersects a point.", "Curve", "Spline")
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve A", "A", "First curve for blend", GH_ParamAccess.item);
            pManager.AddCurveParameter("Curve B", "B", "Second curve for blend", GH_ParamAccess.item);

            pManager.AddPointParameter("Point", "P", "Point for blend intersection", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Continuity", "C", "Continuity of blend (1=tangency, 2=curvature)", GH_ParamAccess.item, 2);
            var param = pManager[3] as Grasshopper.Kernel.Parameters.Param_Integer;
            if (param != null)
            {
                param.AddNamedValue("G1 - Tangency", 1);
                param.AddNamedValue("G2 - Curvature", 2);
            }
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Blend", "B", "Blend curve connecting the end of A to the start of B, ideally coincident with P", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Retrieve input parameters
            Curve crvA = null, crvB = null;
            Point3d pt = Point3d.Unset;
            int continuity = 2;
            if (!DA.GetData(0, ref crvA)) return;
            if (!DA.GetData(1, ref crvB)) return;
            if (!DA.GetData(2, ref pt)) return;
            if (!DA.GetData(3, ref continuity)) return;

            // Check if point is valid
            if (!pt.IsValid)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid point");
                return;
            }

            // Check if continuity value is valid
            if (continuity < 1)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid continuity, G1 assumed");
                continuity = 1;
            }
            else if (continuity > 2)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid continuity, G2 assumed");
                continuity = 2;
            }

            var c = BlendContinuity.Curvature;
            if (continuity == 1) c = BlendContinuity.Tangency;
            if (continuity == 2) c = BlendContinuity.Curvature;

            //Rolling guess
            double factor = double.NaN;
            double minDist = double.MaxValue;
            // The fit stops once the blend passes within one hundredth of the document tolerance
            // of the point.
            double tolerance = 0.01 * GH_Component.DocumentTolerance();

            //First pass - minimising, massive step
            Interval currentRange = new Interval(0, 2);
            int milestone = 0;
            while (true)
            {
                // A false result means no factor in the range gave a usable curve, so the search
                // ends with the best factor found so far.
                if (!SampleBlendRange(crvA, crvB, c, pt, ref currentRange, out var minAt, out var trialMinDist))
                    break;

                // The best factor is kept across all bands, so a later band only replaces it by
                // getting closer.
                if (trialMinDist < minDist)
                {
                    minDist = trialMinDist;
                    factor = minAt;
                }
                if (minDist < tolerance) break;
                if (currentRange.Length < 1e-12)
                {
                    milestone++;
                    switch (milestone)
                    {
                        case 1:
                            currentRange = new Interval(2, 5);
                            continue;
                        case 2:
                            currentRange = new Interval(5, 10);
                            continue;
                        case 3:
                            currentRange = new Interval(10, 50);
                            continue;
                        case 4:
                            currentRange = new Interval(50, 100);
                            continue;
                    }

                    //Did we fail?:
                    this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Blend could not be fitted to point.");
                    break;
                }
            }

            // Create the blend curve
            var blend = Curve.CreateBlendCurve(crvA, crvB, c, factor, factor);

            // Set output
            DA.SetData(0, blend);
        }

        /// <summary>
        /// Samples a range in a sunder-nice way simply to try to find the closest point of the blend curve to a given distance
        /// We return the best "guess" factor and the range surronding it, suitable for further refinements 
        /// </summary>
        /// <param name="range">Will be update to a valid smaller range ir successfuld. Left unchanged elsewise</param>
        /// <param name="minFactor">The "best" "guess" continuity Factor for the next iteration of the fitting .</param>
        /// <param name="minDeviation">The candidate point with the smallest deviation from the curve</param>
        private bool SampleBlendRange(Curve A, Curve B, BlendContinuity c, Point3d target, ref Interval range, out  double minFactor, out  double minDeviation)
        {
            double[] factors = new double[SampleDensity];

            //Defaults
            minFactor = range.Mid;
            minDeviation = double.MaxValue;
            int minIndex = -1;

            for (int i = 0; i < SampleDensity; i++)
            {
                // Samples are i/14 of the range, so both ends are sampled; for
                // range 0-2 the last factor is 2.
                factors[i] = range.ParameterAt(i / (double)(SampleDensity - 1));

                var trialCurve = Curve.CreateBlendCurve(A, B, c, factors[i], factors[i]);
                if (trialCurve == null) continue;

                if (!trialCurve.ClosestPoint(target, out double trialT))
                {
                    // Trial curves are disposed at once because up to fifteen are built per pass.
                    trialCurve.Dispose();
                    continue;
                }

                Point3d tgtPt = trialCurve.PointAt(trialT);
                trialCurve.Dispose();

                //Identify the point there, and calculate the deviation
                double d = tgtPt.DistanceTo(target);

                if (d < minDeviation)
                {
                    minFactor = factors[i];
                    minDeviation = d;
                    minIndex = i;
                }
            }

            // The range is left unchanged when no sample succeeds.
            if (minIndex < 0) return false; //not one valid within range

            //Refine the range. If we're at the end, our range is the valid one, otherwise we can shave off half the range using this divisions info
            if (minIndex == 0) { range.T0 = factors[0]; range.T1 = factors[1];}
            else if (minIndex == SampleDensity - 1) { range.T0 = factors[SampleDensity - 2]; range.T1 = factors[SampleDensity - 1];}
            else {range.T0 = factors[minIndex - 1];range.T1 = factors[minIndex + 1];}

            return true;
        }

        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{14CF43B6-5EB9-460f-899C-BDECE732213A}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.BlendCurveThroughPoint_24x24;
    }
}
