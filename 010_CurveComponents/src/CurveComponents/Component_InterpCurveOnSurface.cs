using System;
using System.Collections.Generic;
using System.Linq;

using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

namespace CurveComponents
{
    /// <summary>
    /// Represents the "Create an interpolated curve through a set of points on a surface"-Component object.
    /// </summary>
    public class Component_InterpCurveOnSurface : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the CrvOnSrf Component class.
        /// </summary>
        public Component_InterpCurveOnSurface()
            : base("Curve On Surface", "CrvSrf",
              "Create an interpolated curve through a set of points on a surface.",
                    "Curve", "Spline")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Base surface", GH_ParamAccess.item);
            // Only X and Y of each point are used, as the surface {u,v} parameters; Z is ignored.
            pManager.AddPointParameter("UV coordinates", "uv", "{v} coordinates of interpolation points", GH_ParamAccess.list);
            pManager.AddBooleanParameter("Closed", "C", "Closed curve", GH_ParamAccess.item, false);
            pManager.HideParameter(0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Resulting nurbs curve", GH_ParamAccess.item);
            pManager.AddNumberParameter("Length", "L", "Curve length", GH_ParamAccess.item);
            pManager.AddIntervalParameter("Domain", "D", "Curve domain", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Surface surface = null;
            bool closed = false;
            if (!DA.GetData(0, ref surface)) { return; }
            if (!DA.GetData(2, ref closed)) { return; }

            List<GH_Point> points = new List<GH_Point>();
            if (!DA.GetDataList<GH_Point>(1, points)) { return; }

            RhinoList<Point2d> list = new RhinoList<Point2d>();
            // Null or invalid points are dropped, so the count checked below may be lower than the
            // input count.
            foreach (GH_Point p in points)
            {
                if ((p != null) && p.IsValid)
                {
                    Point3d pt = p.Value;
                    list.Add(new Point2d(pt.X, pt.Y));
                }
            }

            // At least two valid points are needed; with closing, a second point still yields only
            // a two-point closed list.
            if (list.Count < 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for a curve");
                return;
            }

            if (closed)
            {
                // If the ends are apart, the first point is appended to close the loop; if they
                // already coincide within zero tolerance, the last point is snapped onto the first
                // so no duplicate is added.
                if (list.First.DistanceTo(list.Last) > RhinoMath.ZeroTolerance)
                    list.Add(list.First);
                else
                    list.Last = list.First;
            }

            // Interpolation happens in parameter space using the document tolerance; a null result
            // is reported as an error below.
            Curve curve = surface.InterpolatedCurveOnSurfaceUV(list, DocumentTolerance());
            if (curve != null)
            {
                DA.SetData(0, curve);

                //Output arc length and domain.
                double length = curve.GetLength();
                if (RhinoMath.IsValidDouble(length))
                {
                    DA.SetData(1, length);
                }
                else
                {
                    DA.SetData(1, 0.0);
                }

                DA.SetData(2, curve.Domain);
                // Returns early so the failure message is only raised when no curve was made.
                return;
            }

            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve on surface interpolation failed");
        }

        /// <summary>
        /// Gets the exposure level of this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            // This exposure is shared with the trim-aware isocurve component below.
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{FFE2DBED-9B5D-4f91-8FE3-10C8961AC2F8}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return CurveComponents.Properties.Resources.CrvOnSrf_24x24; }
        }
    }
}
