/*
 * A hidden component that interpolates a curve through points with a chosen degree and an optional
 * periodic flag, using uniform knot spacing only. Component_InterpCurveUpgrader names this
 * component's id as the one it replaces with Component_InterpCurve, which adds a knot style input.
 * SolveInstance reads the degree and the flag, validates them, collects valid points and outputs
 * the curve, its length and its domain.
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
    public class Component_InterpCurve_OBSOLETE : GH_Component, IGH_InitCodeAware
    {
        #region Name and Ownership
        public Component_InterpCurve_OBSOLETE() : base("Interpolate", "IntCrv", "Create an interpolated curve through a set of points.", "Curve", "Spline") { }
        public override GH_Exposure Exposure => GH_Exposure.hidden;
        public override Guid ComponentGuid => new Guid("{F5EA9D41-F062-487e-8DBF-7666CA53FBCD}");
        #endregion
        #region Input and output
        void IGH_InitCodeAware.SetInitCode(string code)
        {
            // Init code given on placement sets input 1, the degree.
            base.AssignInitCodeToInputParameter(1, code);
        }
        protected override System.Drawing.Bitmap Icon => Resources.InterpCrv_24x24;
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Vertices", "V", "Interpolation points", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Degree", "D", "Curve degree", GH_ParamAccess.item, 3);
            pManager.AddBooleanParameter("Periodic", "P", "Periodic curve", GH_ParamAccess.item, false);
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
            bool per = false;

            // Both values are read before the degree is checked, so a missing periodic value also
            // ends the solve, with no message.
            if (!DA.GetData(1, ref deg)) { return; }
            if (!DA.GetData(2, ref per)) { return; }

            // A degree outside 1..11 stops the solve with an error naming the value, e.g. "Invalid
            // curve degree (12)".
            if (deg < 1 || deg > 11)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Invalid curve degree ({0})", deg));
                return;
            }

            // Get all input points.
            List<GH_Point> pts = new List<GH_Point>();
            if (!DA.GetDataList(0, pts)) { return; }

            List<Point3d> crvPts = new List<Point3d>();
            // Null and invalid points are dropped; at least two must remain.
            foreach (GH_Point pt in pts) { if (pt != null && pt.IsValid) crvPts.Add(pt.Value); }
            if (crvPts.Count < 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient vertices for a curve");
                return;
            }

            if (per)
            {
                // A periodic list is closed by appending the first point when the endpoints are
                // farther apart than the fixed threshold; coincident endpoints are left as they
                // are.
                if (crvPts[0].DistanceTo(crvPts[crvPts.Count - 1]) > 4.94e-322) crvPts.Add(crvPts[0]);
            }

            Curve crv;
            // Periodic picks UniformPeriodic and otherwise Uniform; no other spacing is offered.
            if (per) { crv = Curve.CreateInterpolatedCurve(crvPts, deg, CurveKnotStyle.UniformPeriodic); }
            else { crv = Curve.CreateInterpolatedCurve(crvPts, deg, CurveKnotStyle.Uniform); }

            // A null curve leaves all outputs empty, and an invalid length is written as 0.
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
