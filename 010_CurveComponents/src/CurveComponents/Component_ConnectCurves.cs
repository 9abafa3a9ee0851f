/*
 * A Grasshopper component that chains a list of open curves into one output curve, adding a blend
 * from the end of each curve to the start of the next. SolveInstance reads the curves, continuity,
 * close flag and bulge, clamps the continuity to 0..2 and maps it to a BlendContinuity, then drops
 * null, invalid and closed inputs. A single remaining curve is either passed through or blended
 * into itself to form a loop. Otherwise each curve and its connector are appended in order to a
 * PolyCurve, and with the close flag set the last curve is also connected back to the first.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;

namespace CurveComponents
{
    public class Component_ConnectCurves : GH_Component
    {
        public Component_ConnectCurves()
          : base("Connect Curves", "Connect", "Connect a sequence of curves.", "Curve", "Spline")
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Curves to connect", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Continuity", "G", "Continuity of blends (0=position, 1=tangency, 2=curvature)", GH_ParamAccess.item, 2);
            pManager.AddBooleanParameter("Close", "L", "Create a closed loop from all curves", GH_ParamAccess.item, true);
            pManager.AddNumberParameter("Bulge", "B", "Bulge factor for connecting segments", GH_ParamAccess.item, 1.0);
            var param = pManager[1] as Grasshopper.Kernel.Parameters.Param_Integer;
            if (param != null)
            {
                param.AddNamedValue("G0 - Position", 0);
                param.AddNamedValue("G1 - Tangency", 1);
                param.AddNamedValue("G2 - Curvature", 2);
            }
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Joined segments and connecting curves", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Get input
            List<Curve> crvs = new List<Curve>();
            int continuity = 2;
            bool loop = true;
            double bulge = 1.0;
            if (!DA.GetDataList(0, crvs)) return;
            if (!DA.GetData(1, ref continuity)) return;
            if (!DA.GetData(2, ref loop)) return;
            if (!DA.GetData(3, ref bulge)) return;

            if (crvs.Count == 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "At least one curve segment is required.");
                return;
            }
            // A lone closed curve is already a loop, so it is output unchanged here, before the
            // filter below would remove it as a closed segment and leave nothing.
            if (crvs.Count == 1 && crvs[0].IsClosed)
            {
                DA.SetData(0, crvs[0]);
                return;
            }

            // Out-of-range values are clamped rather than rejected; for example 5 becomes 2
            // (curvature) and -1 becomes 0 (position).
            if (continuity < 0)
            {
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

            // Remove any curves that are not usable.
            for (int i = crvs.Count - 1; i >= 0; i--)
            {
                // Walking the list backwards lets RemoveAt shift the later items without skipping
                // the element that follows a removed one.
                if (crvs[i] == null || !crvs[i].IsValid)
                    crvs.RemoveAt(i);
                else if (crvs[i].IsClosed)
                {
                    this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Only open curves can be connected, a closed segment was ignored");
                    crvs.RemoveAt(i);
                }
            }

            // The filter above may have removed every input, for example when all curves were
            // closed or invalid.
            if (crvs.Count == 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Not enough segments remain to be connected");
                return;
            }

            if (crvs.Count == 1)
            {
                if (!loop)
                {
                    DA.SetData(0, crvs[0]);
                    return;
                }

                // Feed a blend curve into itself to create a loop.
                Curve blend = Curve.CreateBlendCurve(crvs[0], crvs[0], bc, bulge, bulge);
                // If the self-blend cannot be built, the single open curve is output as it is.
                if (blend == null)
                {
                    DA.SetData(0, crvs[0]);
                    return;
                }

                crvs.Add(blend);
                // The blend is joined to its own source curve; exactly one joined result means the
                // loop closed into a single curve.
                Curve[] joined_curve = Curve.JoinCurves(crvs, GH_Component.DocumentTolerance());
                if (joined_curve.Length == 1)
                {
                    DA.SetData(0, joined_curve[0]);
                    return;
                }

                // The second curve joined with this is something
                // that ended up being too short - its sensible to just return the original
                DA.SetData(0, crvs[0]);
                return;
            }

            // Each curve is appended followed by its connector to the next one, so the polycurve's
            // segments follow the input order.
            PolyCurve joined = new PolyCurve();
            for (int i = 0; i < crvs.Count; i++)
            {
                joined.Append(crvs[i]);

                // Without the close flag, the last curve gets no connector and the chain stays
                // open.
                if (i == crvs.Count - 1 && !loop)
                    continue;

                int j = i + 1;
                // With the close flag, the last index wraps to 0; three curves give connectors
                // 0→1, 1→2 and 2→0.
                if (j == crvs.Count) j = 0;

                var i_end = crvs[i];
                var j_start = crvs[j];
                // Curves whose ends already touch within 1e-12 are appended with no connector
                // between them.
                if (i_end.PointAtEnd.DistanceTo(j_start.PointAtStart) < 1.0e-12)
                    continue;

                // The same bulge value is used at both ends of every blend.
                var blend = Curve.CreateBlendCurve(i_end, j_start, bc, bulge, bulge);
                if (blend == null)
                {
                    // When no blend can be made, a straight line still bridges the gap between the
                    // two end points.
                    joined.Append(new Line(i_end.PointAtEnd, j_start.PointAtStart));
                    continue;
                }

                joined.Append(blend);
            }
            DA.SetData(0, joined);
        }

        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{D0A1B843-873D-4d1d-965C-B5423B35F327}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.BlendMultipleCurves_24x24;
    }
}
