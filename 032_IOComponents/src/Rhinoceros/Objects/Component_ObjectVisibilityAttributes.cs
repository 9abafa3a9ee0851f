/*
 * Reads or edits an object's visibility attributes. The hidden flag, locked flag and page viewport
 * can each be overridden on their own. SolveInstance starts from the incoming visibility converted
 * to attributes, or from the default value when none is given. It then replaces only the fields
 * whose inputs carry a value. Fields that are not supplied keep what the incoming visibility held,
 * unlike a rebuild from scratch. The combined attributes and each field go to the outputs in the
 * order of the `outputs` array.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Display;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectVisibilityAttributes :
        ZuiComponent
    {
        /// <summary>
        /// All four inputs are optional. SolveInstance fetches them by walking this array with a
        /// counter, so the entry order must match its reads.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ObjectVisibility()
            {
                Name        = "Visibility",
                NickName    = "V",
                Description = "Visibility",
                Optional    = true
            }
            , ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean()
            {
                Name        = "Hidden",
                NickName    = "H",
                Description = "Hidden",
                Optional    = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name        = "Locked",
                NickName    = "L",
                Description = "Locked",
                Optional    = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelPageViewport()
            {
                Name        = "Page",
                NickName    = "P",
                Description = "Page layout",
                Optional    = true
            }
            , ParamRelevance.Secondary),
        };

        /// <summary>
        /// The outputs list the same fields as the inputs, so merged attributes can be taken apart
        /// downstream.
        /// </summary>
        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_ObjectVisibility()
            {
                Name        = "Visibility",
                NickName    = "V",
                Description = "Visibility",
            }
            , ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean()
            {
                Name        = "Hidden",
                NickName    = "H",
                Description = "Hidden",
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name        = "Locked",
                NickName    = "L",
                Description = "Locked",
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelPageViewport()
            {
                Name        = "Page",
                NickName    = "P",
                Description = "Page layout",
            }
            , ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;

        /// <summary>
        /// Saved definitions refer to this component by this GUID, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("VisibilityAttribute");

        public Component_ObjectVisibilityAttributes() :
            base("Visibility Attributes", "Visibility", "Object visibility attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectVisibilityAttributes)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The post-increment advances through `inputs` in declaration order, pairing each read
            // with the matching variable below.
            var index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out ObjectVisibility visibility))
                return;

            TryGetData(DA, inputs[index++].Param.Name, out bool? hidden);
            TryGetData(DA, inputs[index++].Param.Name, out bool? locked);
            TryGetData(DA, inputs[index++].Param.Name, out ModelPageViewport viewport);

            // A null visibility falls back to the default value of the attributes type, which the
            // overrides below then modify.
            var attributes = visibility?.ToAttributes() ?? default;

            // Only a supplied flag overrides. For example, incoming attributes with Hidden false
            // and Locked true, plus a Hidden input of true, give Hidden true and Locked true.
            if (hidden is bool vHidden)
                attributes.Hidden = vHidden;

            if (locked is bool vLocked)
                attributes.Locked = vLocked;

            // The type pattern fails on null, so an empty Page input keeps the viewport from the
            // incoming visibility.
            if (viewport is ModelPageViewport vPage)
                attributes.Viewport = vPage;

            var i = 0;

            TrySetData(DA, outputs[i++].Param.Name, () => attributes);
            TrySetData(DA, outputs[i++].Param.Name, () => attributes.Hidden);
            TrySetData(DA, outputs[i++].Param.Name, () => attributes.Locked);
            // The `as` cast gives null when the stored viewport is not a ModelPageViewport,
            // leaving that output without a page.
            TrySetData(DA, outputs[i++].Param.Name, () => attributes.Viewport as ModelPageViewport);
        }
    }
}
