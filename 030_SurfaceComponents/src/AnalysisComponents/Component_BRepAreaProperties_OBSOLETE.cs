/*
 * Computes the area and area centroid of one Brep and writes them to two outputs. It uses the full
 * area mass property solve and keeps only the area, made positive, and the centroid. A failed
 * solve adds a warning and leaves both outputs empty. A missing input writes nothing. The
 * component is hidden from the toolbar but stays loadable by its GUID.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace SurfaceComponents.AnalysisComponents
{
    public class Component_BRepAreaProperties_OBSOLETE : GH_Component
    {
        public Component_BRepAreaProperties_OBSOLETE() : base("Brep Area", "Area", "Solve Brep area properties.", "Surface", "Analysis")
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
        }

        protected override void SolveInstance(IGH_DataAccess iData)
        {
            Brep brep = null;
            if (iData.GetData(0, ref brep))
            {
                // This overload also solves second moments, which are not output here.
                var amp = AreaMassProperties.Compute(brep);
                if (amp == null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Brep area mass properties could not be solved.");
                    return;
                }
                iData.SetData(0, Math.Abs(amp.Area));
                iData.SetData(1, amp.Centroid);
            }
        }

        #region "additional stuff"

        public override GH_Exposure Exposure
        {
            get { return Grasshopper.Kernel.GH_Exposure.hidden; }
        }

        public override Guid ComponentGuid
        {
            // The GUID identifies the component in saved files and must stay fixed.
            get { return new Guid("{AB766B01-A3F5-4257-831A-FC84D7B288B4}"); }
        }

        protected override Bitmap Icon
        {
            get { return My.Resources.Resources.AreaProperties_24x24; }
        }
        #endregion
    }
}
