/*
 * A hidden component that interpolates a curve through points with given start and end tangent
 * vectors, always with uniform knot spacing. It outputs the curve, its length and its domain.
 * SolveInstance reads degree, tangents and points by the input indices set in RegisterInputParams
 * and stops early on any missing input.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;
using CurveComponents.Properties;
using System.Drawing;


namespace CurveComponents
{
    public class Component_InterpCurveWithTangents_OBSOLETE : GH_Component, IGH_InitCodeAware
    {
        #region Name and Ownership
        public Component_InterpCurveWithTangents_OBSOLETE() : base("Interpolate (t)", "IntCrv(t)", "Create an interpolated curve through a set of points with tangents.", "Curve", "Spline") { }
        public override GH_Exposure Exposure => GH_Exposure.hidden;
        public override Guid ComponentGuid => new Guid("{E8E00FBB-9710-4cfa-A60F-2AAE50B79D06}");
        #endregion
        #region Input and output
        void IGH_InitCodeAware.SetInitCode(string code)
        {
            // Init code given on placement sets input 1, the degree.
            base.AssignInitCodeToInputParameter(1, code);
        }
        protected override System.Drawing.Bitmap Icon => Resources.InterpCrvWithTangents_24x24;
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Vertices", "V", "Interpolation points", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Degree", "D", "Curve degree", GH_ParamAccess.item, 3);
            pManager.AddVectorParameter("Tangent Start", "Ts", "Tangent at start of curve", GH_ParamAccess.item, Vector3d.Zero);
            pManager.AddVectorParameter("Tangent End", "Te", "Tangent at end of curve", GH_ParamAccess.item, Vector3d.Zero);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Resulting nurbs curve", GH_ParamAccess.item);
            pManager.AddNumberParameter("Length", "L", "Curve length", GH_ParamAccess.item);
            pManager.AddIntervalParameter("Domain", "D", "Curve domain", GH_ParamAccess.item);
        }
        #endregion
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int deg = 0;
            if (!DA.GetData(1, ref deg)) { return; }
            // Unlike Component_InterpCurve, a degree outside 1..11 is an error that stops the
            // solve instead of being clamped; for example 0 reports "Invalid curve degree (0)".
            if (deg < 1 || deg > 11)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Invalid curve degree ({0})", deg));
                return;
            }

            // Unset is only a starting value: each vector is overwritten when its GetData
            // succeeds, and a failed read returns before the tangents are used.
            Vector3d tanStart = Vector3d.Unset;
            Vector3d tanEnd = Vector3d.Unset;

            if (!DA.GetData(2, ref tanStart)) return;
            if (!DA.GetData(3, ref tanEnd)) return;

            // Get all input points.
            List<GH_Point> pts = new List<GH_Point>();
            if (!DA.GetDataList(0, pts)) { return; }

            List<Point3d> crvPts = new List<Point3d>();
            // Null and invalid points are dropped before the two-point minimum is checked.
            foreach (GH_Point pt in pts) { if (pt != null && pt.IsValid) crvPts.Add(pt.Value); }
            if (crvPts.Count < 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient vertices for a curve");
                return;
            }

            Curve crv;
            // There is no periodic option here; the knot style is fixed to Uniform and both
            // tangents are passed as read.
            crv = Curve.CreateInterpolatedCurve(crvPts, deg, CurveKnotStyle.Uniform, tanStart, tanEnd);

            // A null curve leaves all outputs empty; a length that is not a valid double is
            // written as 0.
            if (crv != null)
            {
                DA.SetData(0, crv);

                double length = crv.GetLength();

                if (RhinoMath.IsValidDouble(length))
                    DA.SetData(1, length);
                else
                    DA.SetData(1, 0.0);
                DA.SetData(2, crv.Domain);
            }
        }
    }
}
