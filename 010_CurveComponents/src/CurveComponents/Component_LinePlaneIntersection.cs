/*
 * Intersects a line, treated as infinite, with a plane. It outputs the single hit point, its line
 * parameter and its (u, v, 0) coordinates on the plane. Nothing is output when an input is missing
 * or invalid, or when LinePlane reports no intersection.
 */
using System;

using Grasshopper;
using Grasshopper.Kernel;

using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace CurveComponents
{
    public class Component_LinePlaneIntersection : GH_Component
    {
        public Component_LinePlaneIntersection()
          : base("Line | Plane", "PLX",
              "Solve intersection event for a line and a plane.",
              "Intersect", "Mathematical")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddLineParameter("Line", "L", "Base line", GH_ParamAccess.item);
            pManager.AddPlaneParameter("Plane", "P", "Intersection plane", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Point", "P", "Intersection event", GH_ParamAccess.item);
            // t follows Line.PointAt: 0 at From and 1 at To. Values outside [0,1] mean the hit
            // lies beyond the segment ends.
            pManager.AddNumberParameter("Param L", "t", "Parameter {t} on infinite line", GH_ParamAccess.item);
            pManager.AddPointParameter("Param P", "uv", "Parameter {uv} on plane", GH_ParamAccess.item);

            // The uv output holds plane coordinates, not world positions, so its preview is
            // hidden.
            pManager.HideParameter(2);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var line = Line.Unset;
            var plane = Plane.Unset;

            if (!DA.GetData(0, ref line)) return;
            if (!DA.GetData(1, ref plane)) return;

            if (!line.IsValid) return;
            if (!plane.IsValid) return;

            if (!Intersection.LinePlane(line, plane, out double t))
                return;

            // The hit point is recomputed from t so that the point output and the uv output come
            // from the same location.
            plane.ClosestParameter(line.PointAt(t), out double u, out double v);

            DA.SetData(0, line.PointAt(t));
            DA.SetData(1, t);
            DA.SetData(2, new Point3d(u, v, 0));
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{75D0442C-1AA3-47cf-BD94-457B42C16E9F}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.LinePlaneIntersection_24x24;
    }
}
