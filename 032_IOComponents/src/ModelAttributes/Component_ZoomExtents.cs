/*
 * Grasshopper component that zooms a model view to fit a list of geometry. It reads a view, the
 * geometry and an optional border factor, and bounds the geometry in the view's camera
 * coordinates. It then dollies the viewport so that box fits the view and outputs the adjusted
 * view, the box and the border factor that was used.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    public class Component_ZoomExtents : ZuiComponent
    {
        /// <summary>
        /// Input order matters: SolveInstance reads these by position with a running index, so
        /// reordering them changes which parameter each read uses.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ModelView
            {
                Name = "View",
                NickName = "V",
                Description = "The view to adjust"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Geometry
            {
                Name = "Extents",
                NickName = "E",
                Description = "Geometry to be included in the zoom extents",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Border",
                NickName = "B",
                Description = "Border factor. If border > 1.0, then the frustum in enlarged by this factor to provide a border around the view. A factor of 1.1 works well for parallel projections; 0.0 is suggested for perspective projections.",
                Optional = true
            }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Outputs mirror the inputs in the same order, because SolveInstance writes them by
        /// position.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelView
            {
                Name = "View",
                NickName = "V",
                Description = "The view to adjust"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Geometry
            {
                Name = "Extents",
                NickName = "E",
                Description = "Geometry to be included in the zoom extents",
                Access = GH_ParamAccess.list,
                Hidden = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Border",
                NickName = "B",
                Description = "Border factor. If border > 1.0, then the frustum in enlarged by this factor to provide a border around the view. A factor of 1.1 works well for parallel projections; 0.0 is suggested for perspective projections."
            }, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid => new Guid("{218d6810-99a9-4e39-89a1-a11560cfdbc5}");

        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("ZoomExtents");

        public Component_ZoomExtents()
            : base("Zoom Extents", "Zoom Ext", "Zoom view to show all objects", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The post-incremented index walks the inputs in array order: View, then Extents, then
            // Border.
            int i = 0;
            if(!TryGetData(DA, inputs[i++].Param.Name, out ModelView view)) return;
            TryGetDataList(DA, inputs[i++].Param.Name, out IGH_GeometricGoo[] geometry);
            TryGetData(DA, inputs[i++].Param.Name, out double? border);

            // The solve stops here, with no outputs set, when the view read succeeds but yields
            // null.
            if(view is null) return;

            ViewportInfo viewportInfo = view.ToViewportInfo();
            BoundingBox bbox = BoundingBox.Empty;
            // Each geometry is bounded in camera space rather than world space, because the box is
            // handed to DollyExtents, which takes a box in camera coordinates.
            Transform t = viewportInfo.GetXform(CoordinateSystem.World, CoordinateSystem.Camera);
            foreach(IGH_GeometricGoo g in geometry)
            {
                BoundingBox bb = g.GetBoundingBox(t);
                // Starting from BoundingBox.Empty, the first union just takes that geometry's box,
                // and later unions grow it.
                bbox.Union(bb);
            }

            // A missing Border input becomes 0.0, so by default there is no enlargement; a value
            // such as 1.1 widens the frustum by that factor.
            double f = border ?? 0.0;
            viewportInfo.DollyExtents(bbox, f);

            int j = 0;
            TrySetData(DA, outputs[j++].Param.Name, () => new ModelView(viewportInfo, view.Title));
            // The box output is the camera-space box, not a world-space one.
            TrySetData(DA, outputs[j++].Param.Name, () => bbox);
            // The output is the factor actually applied, so an omitted input comes out as 0.0.
            TrySetData(DA, outputs[j++].Param.Name, () => f);
        }
    }
}
