using System;

using System.Drawing;
using System.Windows.Forms;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;

using Rhino;
using Rhino.Display;
using Rhino.Geometry;

namespace AnalysisComponents
{
    public class Component_CurveExtremes_OBSOLETE : Grasshopper.Kernel.GH_Component
    {
        public Component_CurveExtremes_OBSOLETE()
            : base("Extremes", "X-tremez", "Find the extremes (highest and lowest points) on a curve.", "Curve", "Analysis")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.Register_CurveParam("Curve", "C", "Base curve");
            pManager.Register_PlaneParam("Plane", "P", "Plane for extreme direction.", Plane.WorldXY);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Highest", "H", "Highest point on curve.");
            pManager.Register_PointParam("Lowest", "L", "Lowest point on curve.");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Get inputs
            Curve C = null;
            if (!DA.GetData(0, ref C)) return;
            if (!C.IsValid) return;

            Plane P = Plane.Unset;
            if (!DA.GetData(1, ref P)) return;
            if (!P.IsValid) return;

            // Get the plane aligned bounding box of the curve.
            BoundingBox bbox = C.GetBoundingBox(P);
            // The box is measured in plane coordinates, so PointAt's z parameter runs along
            // P.ZAxis.
            if (!bbox.IsValid) return;

            // Construct two points far below and far above the bbox along the Plane.ZAxis direction at the x,y of the center of the bbox.
            Point3d lowest = bbox.PointAt(0.5, 0.5, 0.0); // center of the bbox, at it's base.
            Point3d highest = bbox.PointAt(0.5, 0.5, 1.0); // center of the bbox at it's highest point.
            // This point ends up 1e8 below the base of the box. The curve point
            // nearest to it is the lowest point, so that result goes to output 1, "Lowest". The
            // far offset makes distance depend mostly on height along P.ZAxis.
            lowest -= 1e8 * P.ZAxis;
            // This point ends up 1e8 above the top, so its closest curve point is the highest and
            // goes to output 0.
            highest += 1e8 * P.ZAxis;

            // Get point with closest point to this point.
            double t;
            if (C.ClosestPoint(lowest, out t)) DA.SetData(1, C.PointAt(t));
            
            if (C.ClosestPoint(highest, out t)) DA.SetData(0, C.PointAt(t));
        }

        public override Guid ComponentGuid
        {
            // Saved files find this component by this Guid, so it must stay the same.
            get { return new Guid("{EBD6C758-19AE-4d74-AED7-B8A0392FF743}"); }
        }

        public override GH_Exposure Exposure
        {
            get
            {
                // The obscure flag hides the component unless hidden items are shown.
                return GH_Exposure.primary | GH_Exposure.obscure;
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return CurveComponents.Properties.Resources.Custom_24x24_CurveExtremes;
            }
        }
    }
}
