/*
 * A Grasshopper component that produces an intermediate curve between two curves at a factor from
 * 0 to 1. SolveInstance validates the factor and outputs A or B directly at the ends of the range;
 * otherwise it builds a ruled surface between the two curves and extracts the isocurve at the
 * factor's position along the surface's second direction. A stored blend-type value chooses which
 * surface builder runs and is saved and restored through Write and Read; both builders currently
 * create the same ruled surface.
 */
using System;

using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

using GH_IO.Serialization;

namespace CurveComponents
{
    public class Component_TweenCurves : GH_Component
    {
        /// <summary>
        /// 0 selects StraightBlend and 1 PerpendicularBlend; any other value leaves the surface
        /// null and reports the step 1 error.
        /// </summary>
        private int m_blendType;

        public Component_TweenCurves()
          : base("Tween Curve", "TweenCrv", "Tween between two curves.", "Curve", "Spline")
        {
            UpdateMessage();
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{139619D2-8B18-47B6-B3B9-BF4FEC0D6EB1}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.TweenCurves_24x24;

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve A", "A", "Curve to tween from.", GH_ParamAccess.item);
            pManager.AddCurveParameter("Curve B", "B", "Curve to tween to", GH_ParamAccess.item);
            pManager.AddNumberParameter("Factor", "F", "Tween factor (0.0=Curve A, 1.0=Curve B", GH_ParamAccess.item, 0.5);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Tween", "T", "Resulting tween curve", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Collect parameters
            Curve crvA = null, crvB = null;
            double factor = 0.5;
            if (!DA.GetData(0, ref crvA)) return;
            if (!DA.GetData(1, ref crvB)) return;
            if (!DA.GetData(2, ref factor)) return;

            // Check values
            if (!RhinoMath.IsValidDouble(factor)) return;
            // A slack of 0.000001 lets values such as -0.0000005 or 1.0000005 through; the checks
            // below then snap them to the A or B output.
            if (factor < -0.000001)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Tween factor must be higher than or equal to zero");
                return;
            }
            if (factor > 1.0 + 0.000001)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Tween factor must be less than or equal to one");
                return;
            }

            // Safety feature, tweening at 0.0 is the same as crv A, 1.0 same as crv B.
            if (factor <= 0.0)
            {
                DA.SetData(0, crvA);
                return;
            }
            if (factor >= 1.0)
            {
                DA.SetData(0, crvB);
                return;
            }

            Surface srf = null;
            switch (m_blendType)
            {
                case 0:
                    srf = StraightBlend(crvA, crvB);
                    break;
                case 1:
                    srf = PerpendicularBlend(crvA, crvB);
                    break;
            }

            if (srf == null)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Tween could not be computed [step:1]");
                return;
            }

            // The factor is mapped linearly onto the surface's second domain, e.g. 0.25 on a
            // domain of 0 to 4 gives 1.0; the isocurve in direction 0 at that value is the tween.
            double t = srf.Domain(1).ParameterAt(factor);
            Curve crv = srf.IsoCurve(0, t);

            if (crv == null)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Tween could not be computed [step:2]");
                return;
            }

            DA.SetData(0, crv);

            // The surface is disposed only after the isocurve has been extracted and set as
            // output.
            srf.Dispose();
        }

        private Surface StraightBlend(Curve A, Curve B)
        {
            return NurbsSurface.CreateRuledSurface(A, B);
        }

        private Surface PerpendicularBlend(Curve A, Curve B)
        {
            return NurbsSurface.CreateRuledSurface(A, B);
        }

        /// <summary>
        /// Builds a cubic curve from the point at ta on A to the point at tb on B, using end
        /// tangents turned a quarter turn and scaled to half the gap as the two inner control
        /// points; e.g. a gap of 10 gives handles of length 5 times the tangent length.
        /// </summary>
        private Curve SpanCurve(Curve A, Curve B, double ta, double tb)
        {
            Point3d end_pt0 = A.PointAt(ta);
            Point3d end_pt1 = B.PointAt(tb);

            double length = end_pt0.DistanceTo(end_pt1);
            // Coincident end points within 1e-12 produce no span curve.
            if (length < 1e-12) return null;

            Vector3d end_tan0 = A.TangentAt(ta);
            Vector3d end_tan1 = B.TangentAt(tb);

            Vector3d link = end_pt1 - end_pt0;
            Vector3d rev_link = -link;
            Vector3d end_cross0 = Vector3d.CrossProduct(end_tan0, link);
            Vector3d end_cross1 = Vector3d.CrossProduct(end_tan0, rev_link);
            end_tan0.Rotate(0.5 * Math.PI, end_cross0);
            end_tan1.Rotate(-0.5 * Math.PI, end_cross1);
            end_tan0 *= 0.5 * length;
            end_tan1 *= 0.5 * length;

            // Four control points with degree 3 give a single open cubic span.
            return NurbsCurve.Create(false, 3, new Point3d[] { end_pt0, end_pt0 + end_tan0, end_pt1 + end_tan1, end_pt1 });
        }

        private void UpdateMessage()
        {
            // Clears the text shown under the component; it is called from the constructor and
            // after Read.
            Message = string.Empty;
        }

        public override bool Write(GH_IWriter writer)
        {
            // The blend type is written under the key "BlendType" before the base component state.
            writer.SetInt32("BlendType", m_blendType);
            return base.Write(writer);
        }

        public override bool Read(GH_IReader reader)
        {
            // The field is reset to 0 first so files without the "BlendType" key fall back to the
            // straight blend.
            m_blendType = 0; reader.TryGetInt32("BlendType", ref m_blendType);
            UpdateMessage();
            return base.Read(reader);
        }
    }
}
