using System;
using System.Linq;

using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

namespace CurveComponents
{
    /// <summary>
    /// Obsolete component, hidden from the interface.
    /// Component_IsoCurve is used instead
    /// </summary>
    public class Component_IsoCurve_OBSOLETE : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the IsoCurve Component class.
        /// </summary>
        public Component_IsoCurve_OBSOLETE()
            : base("Iso Curve", "Iso",
              "Create {uv} isocurves on a surface.",
              "Curve", "Spline")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Base surface", GH_ParamAccess.item);
            pManager.AddPointParameter("UV point", "uv", "{uv} coordinate on surface for isocurve extraction.", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("U Isocurve", "U", "Isocurves in {u} direction", GH_ParamAccess.item);
            pManager.AddCurveParameter("V Isocurve", "V", "Isocurves in {v} direction", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            GH_Surface srfC = null;
            Point3d uv = Point3d.Unset;

            if (!DA.GetData(0, ref srfC)) { return; }
            if (!DA.GetData(1, ref uv)) { return; }

            if (!uv.IsValid) { return; }

            // Direction 0 holds v constant at uv.Y, giving the curve that runs along u; direction
            // 1 holds u at uv.X.
            Curve crvU = srfC.Face.IsoCurve(0, uv.Y);
            Curve crvV = srfC.Face.IsoCurve(1, uv.X);

            if (crvU != null) { DA.SetData(0, crvU); }
            if (crvV != null) { DA.SetData(1, crvV); }
        }

        /// <summary>
        /// Gets the exposure level of this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            // Hidden stops new placement while existing instances still open.
            get { return GH_Exposure.hidden; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{21CA41EE-BC18-4ac8-BA20-713E7EDF541E}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return CurveComponents.Properties.Resources.IsoCurves_24x24; }
        }
    }

    /// <summary>
    /// Component ready to generate isocurves a surface
    /// </summary>
    public class Component_IsoCurve : GH_Component
    {
        /// <summary>
        /// Initialize the component and define the name, id, category
        /// </summary>
        public Component_IsoCurve()
            : base("Iso Curve", "Iso",
              "Construct {uv} isocurves on a surface.",
              "Curve", "Spline")
        {
        }

        /// <summary>
        /// Query for any input parameters needed by the component
        /// </summary>        
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Base surface", GH_ParamAccess.item);
            pManager.AddPointParameter("UV point", "uv", "{uv} coordinate on surface for isocurve extraction.", GH_ParamAccess.item);
        }

        /// <summary>
        /// Query for the output parameters needed by the component
        /// </summary>
        /// <param name="pManager"></param>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("U Isocurve", "U", "Isocurves in {u} direction", GH_ParamAccess.list);
            pManager.AddCurveParameter("V Isocurve", "V", "Isocurves in {v} direction", GH_ParamAccess.list);
        }

        /// <summary>
        /// Actually compute the isocurves. Called by Grasshopper.
        /// </summary>
        /// <param name="DA"></param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            GH_Surface srfC = null;
            Point3d uv = Point3d.Unset;

            if (!DA.GetData(0, ref srfC)) { return; }
            if (!DA.GetData(1, ref uv)) { return; }

            Curve[] crvU = null;
            Curve[] crvV = null;

            // On an invalid coordinate the arrays stay null and the outputs are still set,
            // clearing any stale data.
            if (!uv.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "UV coordinate is not valid");
            }
            else
            {
                crvU = srfC.Face.TrimAwareIsoCurve(0, uv.Y);
                crvV = srfC.Face.TrimAwareIsoCurve(1, uv.X);
            }

            DA.SetDataList(0, crvU);
            DA.SetDataList(1, crvV);
        }



        /// <summary>
        /// Gets the exposure level of this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Must differ from the hidden component's GUID, as both are registered.
            get { return new Guid("{D1D57181-D594-41e8-8EFB-041E29F8A5CA}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return CurveComponents.Properties.Resources.IsoCurves_24x24; }
        }
    }
}
