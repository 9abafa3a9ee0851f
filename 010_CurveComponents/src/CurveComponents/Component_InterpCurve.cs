/*
 * Builds a NURBS curve through a list of points and outputs the curve, its length and its domain.
 * RegisterInputParams fixes the input order that SolveInstance reads by index: points, degree,
 * periodic flag, knot style. The knot style input carries named values for its three options.
 * SolveInstance clamps an out-of-range degree or knot style with a warning, folds the periodic
 * flag into the knot style, drops invalid points, closes the point list for periodic curves and
 * passes everything to Curve.CreateInterpolatedCurve.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;
using CurveComponents.Properties;

using Grasshopper.Kernel.Parameters;

namespace CurveComponents
{
    public class Component_InterpCurve : GH_Component, IGH_InitCodeAware
    {
        #region Name and Ownership
        public Component_InterpCurve() : base("Interpolate", "IntCrv", "Create an interpolated curve through a set of points.", "Curve", "Spline") { }
        public override GH_Exposure Exposure => GH_Exposure.primary;
        public override Guid ComponentGuid => new Guid("{2B2A4145-3DFF-41d4-A8DE-1EA9D29EEF33}");
        #endregion
        #region Input and output
        void IGH_InitCodeAware.SetInitCode(string code)
        {
            // Init code typed when placing the component goes to input 1, the degree.
            base.AssignInitCodeToInputParameter(1, code);
        }
        protected override System.Drawing.Bitmap Icon => Resources.InterpCrv_24x24;
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Vertices", "V", "Interpolation points", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Degree", "D", "Curve degree", GH_ParamAccess.item, 3);
            pManager.AddBooleanParameter("Periodic", "P", "Periodic curve", GH_ParamAccess.item, false);
            pManager.AddIntegerParameter("KnotStyle", "K", "Knot spacing (0=uniform, 1=chord, 2=sqrtchord)", GH_ParamAccess.item, (int)CurveKnotStyle.Chord);

            // Input 3 is the knot style added just above; the cast is checked, so a different
            // parameter type there only loses the named values.
            var p = pManager[3] as Param_Integer;
            if (p != null)
            {
                p.AddNamedValue("Uniform Spacing", (int)CurveKnotStyle.Uniform);
                p.AddNamedValue("Chord Spacing", (int)CurveKnotStyle.Chord);
                p.AddNamedValue("Sqrt(Chord) Spacing", (int)CurveKnotStyle.ChordSquareRoot);
            }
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
            // Degree
            int degree = 0;
            // Any scalar input that yields no data ends the solve before the points are read,
            // leaving every output empty.
            if (!DA.GetData(1, ref degree))
                return;

            // Periodic
            bool periodic = false;
            if (!DA.GetData(2, ref periodic))
                return;

            // KnotStyle
            int knotstyle = 0;
            if (!DA.GetData(3, ref knotstyle))
                return;

            // Validate data
            if (degree < 1)
            {
                // Degree is clamped to 1..11 rather than rejected; for example 14 becomes 11 with
                // a warning and the solve continues.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve degree must be higher than zero");
                degree = 1;
            }
            if (degree > 11)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve degree must be less than twelve");
                degree = 11;
            }
            if (knotstyle < 0)
            {
                // Knot style is clamped to 0..2 the same way, so -1 becomes uniform and 5 becomes
                // square-root chord spacing.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Valid knot spacing values are 0, 1 and 2");
                knotstyle = 0;
            }
            if (knotstyle > 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Valid knot spacing values are 0, 1 and 2");
                knotstyle = 2;
            }
            if (degree % 2 == 0 && periodic)
            {
                // This is only a remark: the solve still runs and the periodic knot style is still
                // used.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Even degree periodic interpolation results in a non-periodic closed curve.");
            }

            // Convert parameter to enum value
            CurveKnotStyle ck = CurveKnotStyle.Uniform;
            // The periodic flag picks the periodic variant of each spacing; for example knot style
            // 2 with periodic true gives ChordSquareRootPeriodic, and style 0 falls to the default
            // branch.
            switch (knotstyle)
            {
                case 1: ck = periodic ? CurveKnotStyle.ChordPeriodic : CurveKnotStyle.Chord; break;
                case 2: ck = periodic ? CurveKnotStyle.ChordSquareRootPeriodic : CurveKnotStyle.ChordSquareRoot; break;
                default: ck = periodic ? CurveKnotStyle.UniformPeriodic : CurveKnotStyle.Uniform; break;
            }

            // Get input points
            List<GH_Point> pts = new List<GH_Point>();
            if (!DA.GetDataList(0, pts))
                return;

            // Convert to list of points
            List<Point3d> crvPts = new List<Point3d>();
            foreach (GH_Point pt in pts)
            {
                // Null or invalid points are skipped, so the two-point check below counts usable
                // points only.
                if (pt != null && pt.IsValid)
                    crvPts.Add(pt.Value);
            }
            if (crvPts.Count < 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient interpolation points for a curve");
                return;
            }

            if (periodic)
            {
                // For a periodic curve the first point is appended unless the last point already
                // lies within RhinoMath.ZeroTolerance of it, so a list that is already closed is
                // not doubled.
                if (crvPts[0].DistanceTo(crvPts[crvPts.Count - 1]) > RhinoMath.ZeroTolerance)
                    crvPts.Add(crvPts[0]);
            }

            // Interpolate curve
            var crv = Curve.CreateInterpolatedCurve(crvPts, degree, ck);

            // Output
            if (crv != null)
            {
                // Outputs are set only when interpolation returned a curve; a null result leaves
                // all three empty.
                DA.SetData(0, crv);

                var length = crv.GetLength();
                // A length that is not a valid double is written as 0.
                if (RhinoMath.IsValidDouble(length))
                    DA.SetData(1, length);
                else
                    DA.SetData(1, 0.0);

                DA.SetData(2, crv.Domain);
            }
        }
    }
}
