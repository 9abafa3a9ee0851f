/*
 * Assembles a NURBS curve from control points, optional weights and a knot list, then outputs it
 * with its length and domain. The degree is not an input: it is derived from how the knot count
 * compares with the point count. A default curve of that degree is first created from the points.
 * Its control points are then replaced by weighted ones and its knots by the supplied values. Only
 * a curve that passes the validity check is output.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace CurveComponents
{
    /// <summary>
    /// Represents the "Nurbs Curve PWK"-Component object.
    /// </summary>
    public class Component_NurbsCurve : GH_Component
    {
		public Component_NurbsCurve()
			: base("Nurbs Curve PWK", "NurbCrv",
					"Construct a nurbs curve from control points, weights and knots.",
					"Curve", "Spline")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddPointParameter("Points", "P", "Curve control points", GH_ParamAccess.list);
			pManager.AddNumberParameter("Weights", "W", "Optional control point weights", GH_ParamAccess.list);
			pManager.AddNumberParameter("Knots", "K", "Nurbs knot vector", GH_ParamAccess.list);
			pManager[1].Optional = true;
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Curve", "C", "Resulting nurbs curve", GH_ParamAccess.item);
			pManager.AddNumberParameter("Length", "L", "Curve length", GH_ParamAccess.item);
			pManager.AddIntervalParameter("Domain", "D", "Curve domain", GH_ParamAccess.item);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			List<Rhino.Geometry.Point3d> points = new List<Rhino.Geometry.Point3d>();
			if(!DA.GetDataList(0, points)) { return; }

			List<double> weights = new List<double>();
			// Weights are optional, so a failed read is ignored and leaves the list empty for the
			// default below.
			DA.GetDataList(1, weights);
			
			List<double> knots = new List<double>();
			if(!DA.GetDataList(2, knots)) { return; }

			if(points.Count < 2)
			{
				AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for a nurbs curve");
				return;
			}

			// With no weights, every point gets weight 1.0. A partial weight list is not padded
			// here; the count check below rejects it.
			if (weights.Count == 0)
			{
				for(int i = 0; i < points.Count; i++)
				{
					weights.Add(1.0);
				}
			}

			if(points.Count != weights.Count)
			{
				AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply equal numbers of weights and points");
				return;
			}

            //Compute nurbs degree
			int deg = knots.Count - points.Count + 1;

            // The degree follows from knot count = points + degree - 1; for example, 4 points and
            // 6 knots give 6 - 4 + 1 = 3. A degree outside 1 to 11 stops the solution.
            if (deg <= 0 || deg > 11)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This curve does not have a valid degree");
                return;
            }

			//Make geometry
            Rhino.Geometry.NurbsCurve curve = Rhino.Geometry.NurbsCurve.Create(false, deg, points);

			if(curve == null)
			{
				AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Nurbs curve is not valid");
				return;
			}

			for(int i = 0; i < curve.Points.Count; i++)
			{
				curve.Points[i] = new Rhino.Geometry.ControlPoint(points[i], weights[i]);
			}

			// By the degree formula above, the created curve has exactly as many knots as were
			// supplied, so knots[i] is in range for every index.
			for(int i = 0; i < curve.Knots.Count; i++)
			{
				curve.Knots[i] = knots[i];
			}

			if(!curve.IsValid)
			{
				AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Nurbs curve is not valid");
				return;
			}
			// Full curve output
			DA.SetData(0, curve);

			double length = curve.GetLength();
			// An invalid length value is written as 0.0, so the output is not left empty once a
			// curve has been produced.
			if(Rhino.RhinoMath.IsValidDouble(length))
			{
				DA.SetData(1, length);
			}
			else
			{
				DA.SetData(1, 0.0);
			}

			DA.SetData(2, curve.Domain);
		}

		public override GH_Exposure Exposure
		{
			get { return GH_Exposure.tertiary | GH_Exposure.obscure; }
		}

        public override Guid ComponentGuid
        {
            get { return new Guid("{1F8E1FF7-8278-4421-B39D-350E71D85D37}"); }
        }

		protected override Bitmap Icon
		{
			get { return CurveComponents.Properties.Resources.NurbsCurveEx_24x24; }
		}
    }
}
