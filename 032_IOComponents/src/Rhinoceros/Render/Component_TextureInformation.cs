/*
 * Reports a render texture's name, notes and pixel dimensions, optionally overriding the name and
 * notes first. SolveInstance walks the static input and output arrays with a running counter, so
 * each array's order must match the order of the reads and writes. When a name or notes value is
 * supplied, the texture's attributes are edited and turned back into a texture before anything is
 * output.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
    internal class Component_TextureInformation : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.hidden;
        public override Guid ComponentGuid => new Guid("{b95aa234-24c2-4ecc-a776-fc0cb0225fa8}");
        protected override Bitmap Icon => Properties.Resources.RenderTextureInformation_24x24;

        public Component_TextureInformation() : base("Texture Information", "Texture Information", "Texture Information", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

        #region input & output parameters
        /// <summary>
        /// Entries are read by position through a counter in SolveInstance, so reordering or
        /// inserting entries changes which parameter each read targets.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String { Name = "Notes", NickName = "N", Description = "Notes", Optional = true }, ParamRelevance.Primary),
        };
        protected override ParamDefinition[] Inputs => inputs;

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String { Name = "Notes", NickName = "N", Description = "Notes" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Width", NickName = "W", Description = "Texture Width (pixels)" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Height", NickName = "H", Description = "Texture Height (pixels)" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Depth", NickName = "D", Description = "Texture Depth (pixels). \r\nUsed for 3D textures."}, ParamRelevance.Primary),
        };
        protected override ParamDefinition[] Outputs => outputs;
        #endregion

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // If the texture cannot be read, the solution stops and no outputs are set. Because
            // the parameter is optional, the value can still be null here, which the
            // null-conditional call below handles.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderTexture texture))
                return;

            TryGetData(DA, inputs[i++].Param.Name, out string name);
            TryGetData(DA, inputs[i++].Param.Name, out string notes);
            if (AnyHasValue(name, notes))
            {
                // The name check only runs when the component has more than one input parameter.
                // An invalid name warns and stops before any output is written.
                if (Params.Input.Count > 1 && name is string && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{name}' is not a valid texture name.");
                    return;
                }

                // Starts from the existing texture's attributes, or from fresh ones when the
                // texture is null. Only supplied fields are overwritten, so a null notes value
                // keeps the current notes.
                var att = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
                if (name is string) att.Name = name;
                if (notes is string) att.Notes = notes;

                // The as cast yields null if the result is another type, and the block below then
                // sets no outputs.
                texture = att.ToModelData() as ModelRenderTexture;
            }

            if (texture is ModelRenderTexture)
            {
                // Resets the counter so writes follow the outputs array order.
                i = 0;
                TrySetData(DA, outputs[i++].Param.Name, () => texture);
                TrySetData(DA, outputs[i++].Param.Name, () => texture.Name);
                TrySetData(DA, outputs[i++].Param.Name, () => texture.Notes);
                // PixelSize2 is a nullable triple whose Item1, Item2 and Item3 feed Width, Height
                // and Depth here. When there is no RenderTexture or no size, a null int is passed
                // instead.
                TrySetData(DA, outputs[i++].Param.Name, () => (texture.Attribs as ModelRenderTexture.Attributes).RenderTexture is RenderTexture rt && rt.PixelSize2.HasValue ? rt.PixelSize2.Value.Item1 : default(int?));
                TrySetData(DA, outputs[i++].Param.Name, () => (texture.Attribs as ModelRenderTexture.Attributes).RenderTexture is RenderTexture rt && rt.PixelSize2.HasValue ? rt.PixelSize2.Value.Item2 : default(int?));
                TrySetData(DA, outputs[i++].Param.Name, () => (texture.Attribs as ModelRenderTexture.Attributes).RenderTexture is RenderTexture rt && rt.PixelSize2.HasValue ? rt.PixelSize2.Value.Item3 : default(int?));
            }
        }
    }
}
