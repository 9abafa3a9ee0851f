/*
 * Builds or modifies a Rhino blend render material from Grasshopper inputs and reports its parts
 * back out. SolveInstance reads the five inputs in array order and stops when there is neither an
 * existing material nor a name, or when the name is invalid. If any optional input is present, it
 * makes sure the render material is of the blend type and then sets its two child materials and
 * its mix amount. The resulting material, or the unchanged input material, is then split into the
 * five outputs in the same order.
 */
using System.Drawing;
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_BlendMaterial : ZuiComponent
    {
        /// <summary>
        /// Input order matters: SolveInstance reads each value by position through an incrementing
        /// index, so reordering these entries changes which input feeds which variable.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        [
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material 1", NickName = "M1", Description = "The first material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material 2", NickName = "M2", Description = "The second material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Blend Amount", NickName = "Ba", Description = "The amount of blending between the two materials\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary)
        ];

        /// <summary>
        /// Output entries mirror the inputs and are filled by position in the same way.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        [
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material 1", NickName = "M1", Description = "The first material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial { Name = "Material 2", NickName = "M2", Description = "The second material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Blend Amount", NickName = "Ba", Description = "The amount of blending between the two materials\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary)
        ];

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new("{c47a8005-e480-4679-8b9e-4548b1890a23}");
        protected override Bitmap Icon => Properties.Resources.RenderMaterial_Blend_24x24;

        public Component_BlendMaterial() : base(
            name: "Blend Material",
            nickname: "Blend Material",
            description: "Blend Material",
            category: ModuleOptions.ComponentsCategory,
            subCategory: ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Shared cursor into inputs; each TryGetData call advances it, so the calls must stay
            // in the array's order.
            var index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material)) return; // try access the input model material
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name)) return; // try access the input material name

            // Unlike the first two reads, a failed read here does not stop the solve.
            TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material1); // try access the first input material
            TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material2); // try access the second input material
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot blendAmount); // try access the input blend amount

            // Material and Name have different types, so they can be the same reference only when
            // both are null; valid is false exactly when neither input supplied a value.
            var valid = !ReferenceEquals(material, name);

            if (Params.Input.Count > 1) // check this isn't the preview instance
            {
                // With valid false, name is null, so this warning fires whenever neither Material
                // nor Name was supplied.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                    return;
                }
                else if (!(name is null) && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
                    return;
                }
            }

            if (AnyHasValue(name, material1, material2, blendAmount)) // if any of the optional inputs have been set
            {
                var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes(); // existing material or new material

                if (name is not null)
                    attributes.Name = name;

                // With no render content, as with a fresh Attributes, a new blend material is
                // created from its type id.
                if (attributes.RenderMaterial is null)
                    attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.V8BlendMaterialType) as RenderMaterial;

                else if (attributes.RenderMaterial.TypeId != ContentUuids.V8BlendMaterialType)
                {
                    // An existing material of another type is replaced by a blend material that
                    // copies matching data from it through MatchData, so shared settings carry
                    // over.
                    var newMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.V8BlendMaterialType) as RenderMaterial;
                    newMaterial.MatchData(attributes.RenderMaterial);
                    attributes.RenderMaterial = newMaterial;
                }

                // Children are addressed by the slot names "material-1", "material-2" and
                // "mix-amount"; the output getters below read the same names.
                if (material1 is not null)
                    attributes.RenderMaterial?.SetChild(material1.ToRenderMaterial(null), "material-1");

                if (material2 is not null)
                    attributes.RenderMaterial?.SetChild(material2.ToRenderMaterial(null), "material-2");

                // The blend amount is written into the "mix-amount" child slot as a number.
                if (blendAmount is not null)
                    blendAmount.ApplyToChildSlot(attributes.RenderMaterial, "mix-amount", SlotType.Number);

                // Rebuilds the model material from the edited attributes; this replaces the input
                // material for the outputs below.
                material = attributes.ToModelData() as ModelRenderMaterial;
            }

            // Nothing is output when no material came in and none was built.
            if (material is not null)
            {
                // Reset so the outputs are written by position, in array order.
                index = 0;
                // valid can only be false here when the component has at most one input, since
                // otherwise the solve returned earlier; then the Material output is null while the
                // other outputs still show the material's parts.
                TrySetData(DA, outputs[index++].Param.Name, () => valid ? material : null);
                TrySetData(DA, outputs[index++].Param.Name, () => material.Name);
                TrySetData(DA, outputs[index++].Param.Name, () => material.GetChildMaterial("material-1"));
                TrySetData(DA, outputs[index++].Param.Name, () => material.GetChildMaterial("material-2"));
                TrySetData(DA, outputs[index++].Param.Name, () => material.GetTextureSlot("mix-amount"));
            }
        }
    }
}
