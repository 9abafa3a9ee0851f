/*
 * Builds or edits a multiplication render texture that multiplies two colour or texture slots,
 * with swap and super-sample switches, and reports the settings back. SolveInstance reads six
 * inputs in array order and applies the same name and validity checks as the mask component. It
 * rebuilds only when a name, a colour slot or a switch is supplied. The rebuild starts from the
 * incoming texture's attributes when one is given and converts content of another type to a
 * multiplication texture. It then writes each supplied setting and makes new model data. All
 * outputs are read back from the resulting texture rather than copied from the inputs.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;
using Param_Texture = Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_MultiplicationTexture : ZuiComponent
    {
        /// <summary>
        /// Order must match the six sequential reads in SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Texture {Name="Texture", NickName="T", Description="Texture", Optional=true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name="Name", NickName="N", Description="Name", Optional=true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 1", NickName="C1",Description="The first colour of the multiplication texture", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 2", NickName="C2",Description="The second colour of the multiplication texture", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name="Swap Colours", NickName="Sc", Description="Swap colours", Optional=true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name="Super Sample", NickName="Ss", Description="Super Sample", Optional=true }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Order must match the six TrySetData calls, which write by position.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Texture { Name="Texture", NickName="T", Description="Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name="Name", NickName="N", Description="Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 1", NickName="C1",Description="The first colour of the multiplication texture" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 2", NickName="C2",Description="The second colour of the multiplication texture" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name="Swap Colours", NickName="Sc", Description="Swap colours", Optional=true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name="Super Sample", NickName="Ss", Description="Super Sample", Optional=true }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Sixth ribbon section, marked obscure.
        /// </summary>
        public override GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.senary | Grasshopper.Kernel.GH_Exposure.obscure;

        /// <summary>
        /// Saved definitions find the component by this id, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{14ae84a0-a67e-480f-acc8-68f172f2e297}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderMultiplyTexture_24x24;

        public Component_MultiplicationTexture() : base("Multiplication Texture", "Multiplication Texture", "Multiply two colors (or textures) together to create a new texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;

            // Input
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture)) { return; }
            TryGetData(DA, inputs[index++].Param.Name, out string name);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot color1);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot color2);
            // Nullable flags tell "not supplied" apart from false, so an empty input leaves the
            // stored field untouched.
            TryGetData(DA, inputs[index++].Param.Name, out bool? swapColor);
            TryGetData(DA, inputs[index++].Param.Name, out bool? superSample);

            // Validate
            bool valid = texture is object || name is object;
            if (Params.Input.Count > 1)
            {
                // A null name always passes IsNullOrEmpty, so with more than one input shown,
                // having neither texture nor name always warns and stops.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                    return;
                }
                if (name is object && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // Texture is not part of this test: when only a texture arrives, nothing is rebuilt
            // and it passes through unchanged to the outputs.
            if (AnyHasValue(name, color1, color2, superSample, swapColor))
            {
                // Attributes
                var att = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

                // Core stuff
                if (name is object)
                {
                    att.Name = name;
                }

                // Rendering stuff
                if (att.RenderTexture is null)
                {
                    att.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MultiplyTextureType) as RenderTexture;
                }
                else if (att.RenderTexture.TypeId != ContentUuids.MultiplyTextureType)
                {
                    // Existing content of another type is replaced by a multiplication texture,
                    // and MatchData carries its data across.
                    var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MultiplyTextureType) as RenderTexture;
                    newTexture.MatchData(att.RenderTexture);
                    att.RenderTexture = newTexture;
                }

                // Color 1
                if (color1 is object)
                {
                    // Applies the slot as a colour to the color-one child slot; Colour 2 below
                    // does the same for color-two.
                    color1.ApplyToChildSlot(att.RenderTexture, "color-one", SlotType.Color);
                }
                // Color 2
                if (color2 is object)
                {
                    color2.ApplyToChildSlot(att.RenderTexture, "color-two", SlotType.Color);
                }
                // Swap colour
                if (swapColor.HasValue)
                {
                    // Only a supplied flag is written: Swap Colours = true stores true in
                    // swap-colors, while an empty input keeps the value taken from the source
                    // texture.
                    att.RenderTexture.Fields.Set("swap-colors", swapColor.Value);

                }
                // Super Sample
                if (superSample.HasValue)
                {
                    att.RenderTexture.Fields.Set("super-sample", superSample.Value);

                }

                // Create the texture
                texture = att.ToModelData() as ModelRenderTexture;
            }

            if (texture is object)
            {
                // Get Render Texture
                index = 0;
                var renderTexture = (texture?.Attribs as ModelRenderTexture.Attributes)?.RenderTexture;

                // Set Data
                TrySetData(DA, outputs[index++].Param.Name, () => valid?texture:null);
                TrySetData(DA, outputs[index++].Param.Name, () => texture.Name);
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetTextureSlot("color-one"));
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetTextureSlot("color-two"));
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
            }
        }
    }
}
