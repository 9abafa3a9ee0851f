/*
 * Builds or edits a Rhino paint render material from an optional existing material, a name, a
 * colour and a gloss amount, and reports the result's material, name, colour and gloss.
 * SolveInstance reads the inputs by walking the static input definitions in order, checks the
 * name, then copies the material's attributes, swaps in a paint-type render material when needed
 * and writes the colour and clamped gloss into its fields. The rebuilt material is then read back
 * field by field for the outputs, so the outputs show the stored values rather than the raw
 * inputs.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Render;
using Grasshopper.Kernel.Parameters;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_PaintMaterial : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{df5ed9cb-835a-4997-aaa0-c09c0c990886}");
        protected override Bitmap Icon => Resources.RenderMaterial_Paint_24x24;

        public Component_PaintMaterial() : base("Paint Material", "Paint Material", "Paint Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        /// <summary>
        /// SolveInstance reads these by position through a running index, so reordering the array
        /// changes which input each typed read is applied to.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour { Name = "Colour", NickName = "C", Description = "The colour of the material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Gloss", NickName = "G", Description = "The amount of gloss of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary) };
        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// Written by position in the same way as the inputs, so the order here must match the
        /// output writes at the end of SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour{ Name = "Colour", NickName =  "C", Description =  "The colour of the material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number{ Name = "Gloss", NickName =  "G", Description =  "The amount of gloss of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary)
        };
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var parameterIndex = 0;
            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out Grasshopper.Rhinoceros.Render.ModelRenderMaterial material))
                return;

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out string name))
                return;

            // Colour and gloss are optional, so a failed read is ignored and the value stays null,
            // which later skips that field update.
            TryGetData(DA, inputs[parameterIndex++].Param.Name, out Color? colour);

            TryGetData(DA, inputs[parameterIndex++].Param.Name, out double? gloss);

            // A reference comparison that is false only when both material and name are null,
            // because a string and a material can never be the same object.
            var valid = (object) material != name;
            // The name checks apply only when more than the single Material input is shown.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // When neither a material nor a name is supplied, a remark is posted and
                    // nothing is output.
                    if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                        return;
                    }
                }
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{name}' is not a valid material name.");
                    return;
                }
            }

            if (AnyHasValue(name, colour, gloss))
            {
                var attr = material?.ToAttributes() ?? new Grasshopper.Rhinoceros.Render.ModelRenderMaterial.Attributes();
                if (name != null)
                    attr.Name = name;

                // The output must hold a paint-type render material; a missing one is created
                // fresh.
                if (attr.RenderMaterial == null)
                    attr.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PaintMaterialType) as RenderMaterial;
                else if (attr.RenderMaterial.TypeId != ContentUuids.PaintMaterialType)
                {
                    // A render material of another type is replaced by a new paint material that
                    // takes over its compatible data through MatchData.
                    var mat = RenderContentType.NewContentFromTypeId(ContentUuids.PaintMaterialType) as RenderMaterial;
                    mat.MatchData(attr.RenderMaterial);
                    attr.RenderMaterial = mat;
                }

                if (colour.HasValue)
                    attr.RenderMaterial?.Fields.Set("color", new Color4f(colour.Value));

                // Gloss is stored as reflectivity and clamped, so 1.4 becomes 1.0 and -0.2 becomes
                // 0.0.
                if (gloss.HasValue)
                    attr.RenderMaterial?.Fields.Set("reflectivity", RhinoMath.Clamp(gloss.Value, 0.0, 1.0));

                // The edited attributes are turned back into model data; the as cast leaves
                // material null if the result is not a ModelRenderMaterial.
                material = attr.ToModelData() as ModelRenderMaterial;
            }

            if (material != null)
            {
                var parameterIndex1 = 0;
                // Outputs are built lazily, and the Material output is null whenever valid is
                // false.
                TrySetData(DA, outputs[parameterIndex1++].Param.Name, () => valid ? material : null);
                TrySetData(DA, outputs[parameterIndex1++].Param.Name, () => material.Name);
                // Colour is read back from the stored field and converted, giving null when the
                // field yields no value.
                TrySetData(DA, outputs[parameterIndex1++].Param.Name, () => material.GetFieldValue<Color4f>("color")?.AsSystemColor());
                TrySetData(DA, outputs[parameterIndex1++].Param.Name, () => material.GetFieldValue<double>("reflectivity"));
            }
        }
    }
}
