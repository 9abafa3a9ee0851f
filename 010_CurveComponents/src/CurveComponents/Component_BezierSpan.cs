/*
 * Builds a cubic curve from two end points and two tangent vectors, then outputs it with its
 * length and parameter domain. SolveInstance reads the four inputs and stops silently if any is
 * missing or unset. It places the control points at A, A + At, B - Bt and B and gives the curve
 * uniform knots. It writes outputs only when the finished curve reports itself valid.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Collections;
using Rhino.Geometry;
using System;
using System.Drawing;
using System.Linq;

namespace CurveComponents
{
    public class Component_BezierSpan : GH_Component
	{
		public Component_BezierSpan()
			: base("Bezier Span", "BzSpan",
			  "Construct a bezier span from endpoints and tangents.",
			  "Curve", "Spline")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddPointParameter("Start point", "A", "Start of curve", GH_ParamAccess.item);
			pManager.AddVectorParameter("Start tangent", "At", "Tangent at start", GH_ParamAccess.item);
			pManager.AddPointParameter("End point", "B", "End of curve", GH_ParamAccess.item); 
			pManager.AddVectorParameter("End tangent", "Bt", "Tangent at end", GH_ParamAccess.item);

		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Curve", "C", "Resulting bezier span", GH_ParamAccess.item);
			pManager.AddNumberParameter("Length", "L", "Curve length", GH_ParamAccess.item);
			pManager.AddIntervalParameter("Domain", "D", "Curve domain", GH_ParamAccess.item);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			Point3d A = Point3d.Unset;
			Vector3d At = Vector3d.Unset;
			Point3d B = Point3d.Unset;
			Vector3d Bt = Vector3d.Unset;
			if (!DA.GetData(0, ref A)) { return; }
			if (!DA.GetData(1, ref At)) { return; }
			if (!DA.GetData(2, ref B)) { return; }
			if (!DA.GetData(3, ref Bt)) { return; }

			if (!A.IsValid) { return; }
			if (!At.IsValid) { return; }
			if (!B.IsValid) { return; }
			if (!Bt.IsValid) { return; }

			//Establish Bezier curve control points.
			NurbsCurve bzCurve = new NurbsCurve(3, 4);
			bzCurve.Points[0] = A;
			// The start tangent is added to A as given, so its length sets how far the second
			// control point sits from the start; for example, A = (0,0,0) and At = (2,0,0) put it
			// at (2,0,0).
			bzCurve.Points[1] = A + At;
			// The end tangent is subtracted from B, so the curve arrives at the end point along
			// the end tangent.
			bzCurve.Points[2] = B - Bt;
			bzCurve.Points[3] = B;

			// Knots are filled only after all four points are set. The IsValid check below guards
			// every output, so an invalid curve leaves all three outputs unset.
			bzCurve.Knots.CreateUniformKnots(1.0);
			if (bzCurve.IsValid) 
			{
				DA.SetData(0, bzCurve);

				//Output arc length and domain.
				double length = bzCurve.GetLength();
				// A length that is not a valid number is written as 0.0, so Length still gets a
				// value whenever a curve is output.
				if (RhinoMath.IsValidDouble(length)) 
				{
					DA.SetData(1, length);
				}
				else 
				{
					DA.SetData(1, 0.0);
				}

				DA.SetData(2, bzCurve.Domain);
			}
		}

		public override GH_Exposure Exposure
		{
			get { return GH_Exposure.primary; }
		}

        public override Guid ComponentGuid
        {
            get { return new Guid("{30CE59CE-22A1-49ee-9E21-E6D16B3684A8}"); }
        }

		protected override System.Drawing.Bitmap Icon
		{
			get { return CurveComponents.Properties.Resources.BezierCurve_24x24; }
		}
    }

}
