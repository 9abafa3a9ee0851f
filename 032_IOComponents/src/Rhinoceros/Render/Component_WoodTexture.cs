/*
 * Builds or edits a Rhino procedural wood render texture from optional Grasshopper inputs, then
 * reports the texture's stored values on matching outputs. SolveInstance reads every input in the
 * order of the inputs array, checks that a texture or a name was given and that any name is valid,
 * and then edits only the properties that carry a value. Those edits go onto the attributes of the
 * incoming texture, or of a new one. The texture is converted to the wood type if it is some other
 * type, and it is rebuilt into model data. Each output is then read back from that rebuilt
 * texture, so clamped values show up as stored.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using IOComponents.Properties;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Create a wood texture.
    /// </summary>
    public class Component_WoodTexture : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position with an incrementing index, so the order here must
        /// match the order of the TryGetData calls there.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        [
            new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the wood texture", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the wood texture", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Grain Thickness", NickName = "Gt", Description = "Grain Thickness", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Radial Noise", NickName = "Rn", Description = "Radial Noise", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Axial Noise", NickName = "An", Description = "Axial Noise", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Blur 1", NickName = "B1", Description = "Blur 1", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Blur 2", NickName = "B2", Description = "Blur 2", Optional = true }, ParamRelevance.Primary),
        ];

        /// <summary>
        /// Filled by position with outputIndex in SolveInstance, so the order must match the order
        /// of the TrySetData calls there.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        [
            new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the wood texture" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the wood texture" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Grain Thickness", NickName = "Gt", Description = "Grain Thickness" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Radial Noise", NickName = "Rn", Description = "Radial Noise" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Axial Noise", NickName = "An", Description = "Axial Noise" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Blur 1", NickName = "B1", Description = "Blur 1" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Blur 2", NickName = "B2", Description = "Blur 2" }, ParamRelevance.Primary),
        ];

        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <inheritdoc/>
        public override Guid ComponentGuid => new("a5936fe0-0a56-4ae8-a9d1-425c7cb84d64");

        /// <inheritdoc/>
        protected override System.Drawing.Bitmap Icon => Resources.RenderWoodTexture_24x24;

        /// <summary>
        /// Initializes a new instance of the <see cref="Component_WoodTexture"/> class.
        /// </summary>
        public Component_WoodTexture() : base("Wood Texture", "Wood Texture", "Create a procedural wood texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        /// <inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;
        /// <inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Advanced once per read so that each call takes the name of the next input
            // definition.
            var index = 0;
            // When reading the Texture input fails, the component returns with no outputs set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture? inputTexture))
                return;

            // Every value from here on is nullable, and a null is treated later as "not given", so
            // that property is left as it was.
            TryGetData(DA, inputs[index++].Param.Name, out string? inputName);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot? inputColor1);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot? inputColour2);
            TryGetData(DA, inputs[index++].Param.Name, out bool? inputColourSwap);
            TryGetData(DA, inputs[index++].Param.Name, out bool? inputSuperSample);
            TryGetData(DA, inputs[index++].Param.Name, out double? inputGrainThickness);
            TryGetData(DA, inputs[index++].Param.Name, out double? inputRadialNoise);
            TryGetData(DA, inputs[index++].Param.Name, out double? inputAxialNoise);
            TryGetData(DA, inputs[index++].Param.Name, out double? inputBlur1);
            TryGetData(DA, inputs[index++].Param.Name, out double? inputBlur2);

            // Compared as plain objects, a texture and a string can only be equal when both are
            // null, so valid is false only when neither Texture nor Name was supplied.
            var valid = (object?)inputTexture != inputName;
            // The checks run only when the component shows more than one input parameter.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // Name is null on this path, so the first test always holds: the component
                    // warns and stops without output.
                    if (string.IsNullOrEmpty(inputName) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                        return;
                    }
                }

                // A name that ModelComponent.IsValidComponentName rejects gives an error and no
                // output, before any texture is built.
                if (inputName is not null && !ModelComponent.IsValidComponentName(inputName))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{inputName}' is not a valid texture name.");
                    return;
                }
            }

            // Edits happen only if AnyHasValue reports a value among the property inputs;
            // otherwise the incoming texture, if any, passes through unchanged.
            if (AnyHasValue(inputName, inputColor1, inputColour2, inputSuperSample, inputColourSwap, inputGrainThickness, inputRadialNoise, inputAxialNoise, inputBlur1, inputBlur2))
            {
                // Edits start from the existing texture's attributes, or from empty attributes
                // when no texture was given, which leads to a new texture.
                var attributes = (inputTexture?.ToAttributes() ?? new ModelRenderTexture.Attributes());
                if (inputName is not null)
                    attributes.Name = (ModelContentName) inputName;
                // A missing render texture is replaced by a fresh wood texture made from the wood
                // type id.
                if (attributes.RenderTexture is null)
                    attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.WoodTextureType) as RenderTexture;
                else if (attributes.RenderTexture.TypeId != ContentUuids.WoodTextureType)
                {
                    // A texture of another type is swapped for a new wood texture, after MatchData
                    // copies the data the two contents share into it.
                    var wood = RenderContentType.NewContentFromTypeId(ContentUuids.WoodTextureType) as RenderTexture;
                    wood.MatchData(attributes.RenderTexture);
                    attributes.RenderTexture = wood;
                }

                // The slot names and field names used here must match the ones the outputs read
                // back below.
                inputColor1?.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
                inputColour2?.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);
                // Fields?.Set quietly skips the write when the texture has no field collection.
                if (inputColourSwap is not null) attributes.RenderTexture.Fields?.Set("swap-colors", inputColourSwap.Value);
                if (inputSuperSample is not null) attributes.RenderTexture.Fields?.Set("super-sample", inputSuperSample.Value);
                // Grain thickness and both blurs are clamped to 0..1, and the two noise values to
                // 0..5; for example, a radial noise of 7.2 is stored as 5 and -1 as 0.
                if (inputGrainThickness is not null) attributes.RenderTexture.Fields?.Set("grain-thickness", RhinoMath.Clamp(inputGrainThickness.Value, 0, 1));
                if (inputRadialNoise is not null) attributes.RenderTexture.Fields?.Set("radial-noise", RhinoMath.Clamp(inputRadialNoise.Value, 0, 5));
                if (inputAxialNoise is not null) attributes.RenderTexture.Fields?.Set("axial-noise", RhinoMath.Clamp(inputAxialNoise.Value, 0, 5));
                if (inputBlur1 is not null) attributes.RenderTexture.Fields?.Set("blur-1", RhinoMath.Clamp(inputBlur1.Value, 0, 1));
                if (inputBlur2 is not null) attributes.RenderTexture.Fields?.Set("blur-2", RhinoMath.Clamp(inputBlur2.Value, 0, 1));

                // The cast yields null if the rebuilt data is not a ModelRenderTexture, and then
                // no outputs are set.
                inputTexture = attributes.ToModelData() as ModelRenderTexture;
            }

            // Reached with a null texture only when none was given and nothing was built, in which
            // case the outputs stay empty.
            if (inputTexture is not null)
            {
                var outputIndex = 0;
                // When neither Texture nor Name was given, the Texture output stays empty even
                // though the other outputs still report the built texture's values.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => !valid ? default : inputTexture);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.Name);
                // These lambdas read from the rebuilt texture, so they return clamped values and
                // any values kept from the incoming texture, not the raw inputs.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetTextureSlot("color-one"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetTextureSlot("color-two"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<bool>("swap-colors"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<bool>("super-sample"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<double>("grain-thickness"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<double>("radial-noise"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<double>("axial-noise"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<double>("blur-1"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => inputTexture.GetFieldValue<double>("blur-2"));
            }
        }
    }
}
