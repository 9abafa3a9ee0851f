/*
 * A Grasshopper component that offsets one curve by a signed distance within a plane and outputs
 * the resulting pieces, joined where possible. SolveInstance checks the distance, falls back to
 * the curve's own plane when no valid plane is supplied, clamps the corner flag to 0..4 and maps
 * it to a CurveOffsetCornerStyle, then calls Curve.Offset followed by Curve.JoinCurves. When the
 * input is a polyline, each joined result is simplified by merging segments and rebuilding lines.
 * The init-code hook lets text typed when the component is created set the distance input.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Rhino;
using Rhino.Collections;
using Rhino.Geometry;

namespace CurveComponents
{
    public class Component_OffsetCurve : GH_Component, IGH_InitCodeAware
    {
        public Component_OffsetCurve()
          : base("Offset Curve", "Offset", "Offset a curve with a specified distance.", "Curve", "Util")
        { }

        void IGH_InitCodeAware.SetInitCode(string code)
        {
            // Input index 1 is the Distance parameter, so init code becomes the offset distance.
            AssignInitCodeToInputParameter(1, code);
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to offset", GH_ParamAccess.item);
            pManager.AddNumberParameter("Distance", "D", "Offset distance", GH_ParamAccess.item, 1.0);
            pManager.AddPlaneParameter("Plane", "P", "Plane for offset operation", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Corners", "C",
                "Corner type flag. Possible values:" + Environment.NewLine + Environment.NewLine +
                "none = 0" + Environment.NewLine +
                "sharp = 1" + Environment.NewLine +
                "round = 2" + Environment.NewLine +
                "smooth = 3" + Environment.NewLine +
                "chamfer = 4", GH_ParamAccess.item, 1);

            // When left unconnected, the plane read fails and becomes Plane.Unset, which the
            // validity check below replaces with the curve's own plane.
            pManager[2].Optional = true;

            var param = pManager[3] as Grasshopper.Kernel.Parameters.Param_Integer;
            if (param != null)
            {
                param.AddNamedValue("None", 0);
                param.AddNamedValue("Sharp", 1);
                param.AddNamedValue("Round", 2);
                param.AddNamedValue("Smooth", 3);
                param.AddNamedValue("Chamfer", 4);
            }
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Resulting offsets", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Collect input
            Curve curve = null;
            double distance = double.NaN;
            Plane plane_def = Plane.Unset;
            int corners_flag = 0;
            if (!DA.GetData(0, ref curve)) return;
            if (!DA.GetData(1, ref distance)) return;
            if (!DA.GetData(2, ref plane_def)) plane_def = Plane.Unset;
            if (!DA.GetData(3, ref corners_flag)) return;

            if (!RhinoMath.IsValidDouble(distance))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Offset distance not a valid number");
                return;
            }

            // An unset or degenerate plane is invalid; only a planar curve can then supply one, so
            // a non-planar curve without a plane fails here even when the distance is zero.
            if (!plane_def.IsValid)
            {
                if (!curve.TryGetPlane(out plane_def))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Offset plane must be provided if the curve is not planar itself");
                    return;
                }
            }

            double distance_abs = Math.Abs(distance);
            // The tolerance is the smaller of the document tolerance and a tenth of the distance;
            // with a document tolerance of 0.01 and a distance of 0.05 it is 0.005, so small
            // offsets are computed more finely.
            double tolerance = Math.Min(GH_Component.DocumentTolerance(), distance_abs * 0.1);
            double angle_tolerance = GH_Component.DocumentAngleTolerance();

            // The flag is clamped, e.g. 7 becomes 4 (chamfer) and -2 becomes 0 (none).
            corners_flag = Math.Min(corners_flag, 4);
            corners_flag = Math.Max(corners_flag, 0);

            // A distance this close to zero returns the input curve as a one-item list instead of
            // offsetting it.
            if (Math.Abs(distance) < 1e-64)
            {
                DA.SetDataList(0, new Curve[] { curve });
                return;
            }

            CurveOffsetCornerStyle corner_type = CurveOffsetCornerStyle.None;
            if (corners_flag == 0) corner_type = CurveOffsetCornerStyle.None;
            if (corners_flag == 1) corner_type = CurveOffsetCornerStyle.Sharp;
            if (corners_flag == 2) corner_type = CurveOffsetCornerStyle.Round;
            if (corners_flag == 3) corner_type = CurveOffsetCornerStyle.Smooth;
            if (corners_flag == 4) corner_type = CurveOffsetCornerStyle.Chamfer;

            // The signed distance is passed unchanged, so positive and negative values offset to
            // opposite sides of the curve within the plane.
            Curve[] offsets = curve.Offset(
                plane_def, distance, tolerance, corner_type);
            if (offsets == null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve offset failed.");
                return;
            }

            // The join uses the document tolerance rather than the reduced offset tolerance, and
            // the final argument keeps the direction of the offset pieces.
            Curve[] joined = Curve.JoinCurves(
                offsets, GH_Component.DocumentTolerance(), true);
            if (joined == null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                    "Offset succeeded, but join failed. Output may be segmented.");
                DA.SetDataList(0, offsets);
                return;
            }

            // The polyline test is on the input curve, not on the offsets.
            if (curve.IsPolyline())
            {
                for (int i = 0; i < joined.Length; i++)
                {
                    // Segments are merged and lines rebuilt using the offset tolerance and an
                    // angle of 0.1 degrees converted to radians; a null result keeps the
                    // unsimplified curve.
                    Curve crv = joined[i].Simplify(
                        CurveSimplifyOptions.Merge | CurveSimplifyOptions.RebuildLines,
                        tolerance, RhinoMath.ToRadians(0.1));
                    if (crv != null)
                        joined[i] = crv;
                }
            }

            DA.SetDataList(0, joined);
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid => new Guid("{1A38D325-98DE-455c-93F1-BCA431BC1243}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.CurveOffset_24x24;
    }
}
