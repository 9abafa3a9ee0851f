/*
 * Solves the full set of area mass properties of one Brep and writes seven outputs: area,
 * centroid, moments of inertia, secondary moments, their error estimates and the radii of
 * gyration. All moment values are expressed in coordinates centred on the area centroid, not in
 * world coordinates. When no Brep is supplied, nothing is written. When the solve fails, a warning
 * is added and every output stays empty. Exposure is hidden, so the component stays loadable in
 * existing definitions without appearing on the toolbar.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace SurfaceComponents.AnalysisComponents
{
    public class Component_BRepAreaMoments_OBSOLETE : GH_Component
    {
        public Component_BRepAreaMoments_OBSOLETE() : base("Brep Area Moments", "AMoments", "Solve Brep area moments.", "Surface", "Analysis")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Base Brep", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter("Area", "A", "Area of Brep", GH_ParamAccess.item);
            pManager.AddPointParameter("Centroid", "C", "Area centroid of Brep", GH_ParamAccess.item);
            pManager.AddVectorParameter("Inertia", "I", "Moments of inertia around the centroid", GH_ParamAccess.item);
            pManager.AddVectorParameter("Inertia (error)", "I±", "Errors on Moments of inertia", GH_ParamAccess.item);
            pManager.AddVectorParameter("Secondary", "S", "Secondary moments of inertia around the centroid", GH_ParamAccess.item);
            pManager.AddVectorParameter("Secondary (error)", "S±", "Errors on Secondary moments", GH_ParamAccess.item);
            pManager.AddVectorParameter("Gyration", "G", "Radii of gyration", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Brep brep = null;
            if (DA.GetData(0, ref brep))
            {
                // The single-argument overload computes every moment, including the second moments
                // needed for the inertia and gyration outputs.
                var amp = AreaMassProperties.Compute(brep);
                if (amp == null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Brep area mass properties could not be solved.");
                    return;
                }
                // Only the area goes through Abs. The moment vectors and their errors are passed
                // through unchanged.
                DA.SetData(0, Math.Abs(amp.Area));
                DA.SetData(1, amp.Centroid);
                // Output indices 2 to 6 must stay in the order registered in RegisterOutputParams,
                // because each SetData call writes by index.
                DA.SetData(2, amp.CentroidCoordinatesMomentsOfInertia);
                DA.SetData(3, amp.CentroidCoordinatesMomentsOfInertiaError);
                DA.SetData(4, amp.CentroidCoordinatesSecondMoments);
                DA.SetData(5, amp.CentroidCoordinatesSecondMomentsError);
                DA.SetData(6, amp.CentroidCoordinatesRadiiOfGyration);
            }
        }

        #region "additional stuff"

        public override GH_Exposure Exposure
        {
            get { return Grasshopper.Kernel.GH_Exposure.hidden; }
        }

        public override Guid ComponentGuid
        {
            // Saved definitions match this component by its GUID, so the value must not change.
            get { return new Guid("{5D2FB801-2905-4a55-9D48-BBB22C73AD13}"); }
        }

        protected override Bitmap Icon
        {
            get { return My.Resources.Resources.AreaMoments_24x24; }
        }
        #endregion
    }
}
