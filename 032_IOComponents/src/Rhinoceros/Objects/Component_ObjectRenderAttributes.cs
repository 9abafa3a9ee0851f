/*
 * Reads an object's render attributes or edits them, and exposes each part on its own output.
 * SolveInstance starts from the render value on the first input. If a material, texture mappings,
 * shadow flags or meshing parameters are supplied, it converts that value into an editable
 * attribute set, or starts a blank one. It overwrites only the supplied fields and uses the
 * result. The six outputs then receive the whole value followed by each of its parts, in input
 * order.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectRenderAttributes : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these six entries by a running index, so their order must match the
        /// reads there. Texture mappings use list access, while every other input carries a single
        /// item.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ObjectRender {Name = "Render", NickName = "R", Description = "Object Render Attributes", Optional = true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectRenderMaterial {Name = "Object Material", NickName = "Om", Description = "Object Render Material", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureMapping {Name = "Texture Mappings", NickName = "Tm", Description = "One or more Rhino texture mappings applied to the object", Access = GH_ParamAccess.list, Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean {Name = "Casts Shadows", NickName = "Cs", Description = "Casts Shadows", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean {Name = "Receives Shadows", NickName = "Rs", Description = "Receives Shadows", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelMeshingParameters {Name = "Mesh Settings", NickName = "Ms", Description = "Meshing Parameters", Optional = true}, ParamRelevance.Primary)
        };

        /// <summary>
        /// Outputs mirror the inputs one to one and are filled in this order.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ObjectRender {Name = "Render", NickName = "R", Description = "Object Render Attributes"}, ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectRenderMaterial {Name = "Object Material", NickName = "Om", Description = "Object Render Material"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureMapping {Name = "Texture Mappings", NickName = "Tm", Description = "One or more Rhino texture mappings applied to the object", Access = GH_ParamAccess.list, Hidden = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean {Name = "Casts Shadows", NickName = "Cs", Description = "Casts Shadows"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean {Name = "Receives Shadows", NickName = "Rs", Description = "Receives Shadows"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelMeshingParameters {Name = "Mesh Settings", NickName = "Ms", Description = "Meshing Parameters"}, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.quinary;

        public override Guid ComponentGuid => new Guid("{6c814c77-ec1b-44d6-bf5a-e637d4b34256}");

        protected override Bitmap Icon => Properties.Resources.RenderAttributes_24x24;

        public Component_ObjectRenderAttributes() : base("Render Attributes", "Render", "Object render attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // If TryGetData reports false for the base render input, the solve stops without
            // setting any output.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ObjectRender render))
                return;

            TryGetData(DA, inputs[i++].Param.Name, out ObjectRenderMaterial objectRenderMaterial);
            // Texture mappings arrive as an array from a list input and are filtered further down
            // before they are stored.
            TryGetDataList(DA, inputs[i++].Param.Name, out ModelTextureMapping[] modelTextureMappings);
            TryGetData(DA, inputs[i++].Param.Name, out bool? castsShadows);
            TryGetData(DA, inputs[i++].Param.Name, out bool? receivesShadows);
            TryGetData(DA, inputs[i++].Param.Name, out ModelMeshingParameters meshingParameters);

            #region Argument checking

            // Unlike the linetype and print width components, supplied fields are merged into the
            // incoming render value. Fields with no input keep what the incoming value held.
            if (AnyHasValue(objectRenderMaterial, modelTextureMappings, castsShadows, receivesShadows, meshingParameters))
            {
                // With no incoming render, the null-conditional yields null and a fresh attribute
                // set is created instead.
                var attributes = render?.ToAttributes() ?? new ObjectRender.Attributes();
                // Each field is assigned only when its input supplied something. Passing only
                // Casts Shadows = false changes that flag and leaves material, meshing and
                // mappings unchanged.
                if (objectRenderMaterial != null)
                    attributes.Material = (ObjectRenderMaterial.Value) objectRenderMaterial;
                if (castsShadows.HasValue)
                    attributes.CastsShadows = castsShadows;
                if (receivesShadows.HasValue)
                    attributes.ReceivesShadows = receivesShadows;
                if (meshingParameters != null)
                    attributes.MeshingParameters = meshingParameters;
                // OfType drops null entries, so a list holding two mappings and one empty item
                // stores two mappings.
                if (modelTextureMappings != null)
                    attributes.TextureMappings = modelTextureMappings.OfType<ModelTextureMapping>().ToArray();

                // The edited attribute set becomes the render value, so the outputs below report
                // the merged result.
                render = attributes;
            }

            #endregion

            // Without a render value, all six outputs are left unset.
            if (render != null)
            {
                int o = 0;
                TrySetData(DA, outputs[o++].Param.Name, () => render);
                TrySetData(DA, outputs[o++].Param.Name, () => render.Material);
                // Texture mappings go out through the list setter, matching the list access
                // declared on that output.
                TrySetDataList(DA, outputs[o++].Param.Name, () => render.TextureMappings);
                TrySetData(DA, outputs[o++].Param.Name, () => render.CastsShadows);
                TrySetData(DA, outputs[o++].Param.Name, () => render.ReceivesShadows);
                TrySetData(DA, outputs[o++].Param.Name, () => render.MeshingParameters);
            }
        }
    }
}
