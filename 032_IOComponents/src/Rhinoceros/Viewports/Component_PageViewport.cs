/*
 * Creates or modifies a layout viewport from optional order, name, view and page settings inputs,
 * then exposes the layout's properties as outputs. A layout is identified either by the incoming
 * Layout value or by a Name. With neither, the component still builds attributes but sets the
 * Layout output to null and adds a remark. Before anything is built, the name and the view are
 * checked, and a failed check ends the solve with a warning and no outputs. Inputs and outputs are
 * both read and written by position through a running index, so their definition arrays must stay
 * in the same order.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using IOComponents.Properties;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Viewports
{
    public class Component_PageViewport : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;


        public override Guid ComponentGuid => new Guid("{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}");

        protected override Bitmap Icon => Resources.LayoutViewports_24x24;


        public Component_PageViewport() : base("Layout Viewport", "Layout Viewport", "Layout Viewport", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory) { }

        /// <summary>
        /// The order of these entries must match the sequence of TryGetData calls in SolveInstance,
        /// which picks each name by index.
        /// </summary>
        static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ModelPageViewport
            {
                Name = "Layout",
                NickName = "Ly",
                Description = "The Rhino layout viewport",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer
            {
                Name = "Order",
                NickName = "O",
                Description = "The layout order index",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_String
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the layout",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelView
            {
                Name = "View",
                NickName = "V",
                Description = "The view orientation",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_PageSettings
            {
                Name = "Page Settings",
                NickName = "Ps",
                Description = "The page layout settings",
                Optional = true
            }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// The order matches the TrySetData calls in SolveInstance, which also pick each name by
        /// index.
        /// </summary>
        static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_ModelPageViewport
            {
                Name = "Layout",
                NickName = "Ly",
                Description = "The Rhino layout viewport"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer
            {
                Name = "Order",
                NickName = "O",
                Description = "The layout order index",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_String
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the layout"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelView
            {
                Name = "View",
                NickName = "V",
                Description = "The view orientation",
                Hidden = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_PageSettings
            {
                Name = "Page Settings",
                NickName = "Ps",
                Description = "The page layout settings"
            }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Outputs => outputs;


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            // For these four reads, a failed read ends the solve. The View read below does not, so
            // solving continues whatever that read returns.
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelPageViewport page)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out int? order)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name)) return;
            TryGetData(DA, inputs[index++].Param.Name, out ModelView view);
            if (!TryGetData(DA, inputs[index++].Param.Name, out PageSettings pageSettings)) return;

            // A new layout needs a name and an existing one needs the Layout input; this flag
            // decides whether the Layout output is filled.
            bool valid = page is object || name is object;
            // When nothing is edited, the incoming layout, if any, is passed straight to the
            // outputs.
            if (AnyHasValue(order, name, view, pageSettings))
            {
                // Only a remark, not an error: solving goes on and the remaining outputs are still
                // filled from the built page.
                if (!valid)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Remark,
                        "Assign a 'Name' to create a new layout,\r\nor use the 'Layout' input to modify an existing one.");
                }
                // Invalid names stop the solve before any layout data is built.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{name}' is not a valid layout name.");
                    return;
                }

                // A null view yields null here, which leaves the existing view untouched.
                var viewportInfo = view?.ToViewportInfo();
                if (viewportInfo is object)
                {
                    // Only a parallel projection whose camera Z axis is exactly the world Z axis
                    // passes, meaning a plan-style view. A perspective view, or one with a tilted
                    // camera axis, is rejected.
                    if (viewportInfo.IsPerspectiveProjection || viewportInfo.CameraZ != Rhino.Geometry.Vector3d.ZAxis)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{view}' is not a valid layout view.");
                        return;
                    }
                }

                // Edits start from the existing layout's attributes, or from defaults when only a
                // name was given.
                var attributes = page?.ToAttributes() ?? new ModelPageViewport.Attributes();

                if (order.HasValue) attributes.Order = order;
                if (name is object) attributes.Name = name;
                // The new view is tied to the attributes' Path.
                if (viewportInfo is object) attributes.View = new ModelView(viewportInfo, attributes.Path);
                if (pageSettings is object) attributes.PageSettings = pageSettings;

                // The rebuilt layout replaces the input for all outputs.
                page = attributes.ToModelData() as ModelPageViewport;
            }

            // With no layout at all, every output is left unset.
            if (page is object)
            {
                index = 0;
                // An unidentified layout (no Layout input and no Name) is output as null, while
                // its order, name, view and page settings are still exposed.
                TrySetData(DA, outputs[index++].Param.Name, () => valid ? page : null);
                TrySetData(DA, outputs[index++].Param.Name, () => page.Order);
                TrySetData(DA, outputs[index++].Param.Name, () => page.Name);
                TrySetData(DA, outputs[index++].Param.Name, () => page.View);
                TrySetData(DA, outputs[index++].Param.Name, () => page.PageSettings);
            }
        }
    }
}
