/*
 * Builds or edits a render texture slot from optional inputs and splits the result back into its
 * parts. SolveInstance reads the inputs in the order of the static inputs array. It copies any
 * supplied values onto the attributes of an incoming slot, or onto a fresh attribute set, and
 * converts them back into a slot. It then writes the slot and each of its properties to the
 * outputs, in the order of the outputs array.
 */
using System;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Texture slot component object.
    /// </summary>
    public class Component_TextureSlot : ZuiComponent
    {
        /// <summary>
        /// Input definitions.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name = "Texture Slot",
                NickName = "Ts",
                Description = "The texture slot",
                Optional = true,
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_GenericObject
            {
                Name = "Value",
                NickName = "V",
                Description = "The value of the texture slot (ie. number or colour)",
                Optional = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_ModelRenderTexture
            {
                Name = "Texture",
                NickName = "T",
                Description = "The texture of the texture slot",
                Optional = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean
            {
                Name = "Enabled",
                NickName = "E",
                Description = "Is the texture enabled in the texture slot",
                Optional = true
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number
            {
                Name = "Amount",
                NickName = "A",
                Description = "The amount the texture contributes to the overall value of the texture slot.",
                Optional = true
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Output definitions.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name = "Texture Slot",
                NickName = "Ts",
                Description = "The texture slot",
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_GenericObject
            {
                Name = "Value",
                NickName = "V",
                Description = "The value of the texture slot (ie. number or colour)",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_ModelRenderTexture
            {
                Name = "Texture",
                NickName = "T",
                Description = "The texture of the texture slot",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean
            {
                Name = "Enabled",
                NickName = "E",
                Description = "Is the texture enabled in the texture slot",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number
            {
                Name = "Amount",
                NickName = "A",
                Description = "The amount the texture contributes to the overall value of the texture slot.",
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// The exposure of the component.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// The Unique ID of the component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{855d8c95-f10a-490f-8887-98162f4759e4}");

        /// <summary>
        /// The icon.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => Resources.TextureSlot_24x24;

        /// <summary>
        /// Initialises the object.
        /// </summary>
        public Component_TextureSlot() : base("Texture Slot", "Texture Slot", "Texture slot used in material definitions",
            ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        /// <summary>
        /// Instance input parameters.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// Instance output parameters.
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Solve an instance of this component.
        /// </summary>
        /// <param name="DA">The DataAccess object from which to retrieve data etc.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each read or write advances its counter, so every call picks the next parameter
            // definition. The calls below must stay in the same order as the inputs and outputs
            // arrays.
            int inputIndex = 0, outputIndex = 0;

            // Get the texture slot data
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelTextureSlot textureSlot))
            {
                // When the slot read reports failure, the solve stops here and no outputs are set.
                return;
            }

            // The results of these reads are ignored. An input with no data leaves its variable
            // null or without a value, which the code below treats as not supplied.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out IGH_Goo value);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderTexture texture);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? enabled);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? amount);

            // A slot is rebuilt only when at least one input carries data. With none, textureSlot
            // stays null and the output block below is skipped.
            if (textureSlot != null || value != null || texture != null || enabled.HasValue || amount.HasValue)
            {
                // Starting from the incoming slot's attributes keeps every field that is not
                // overridden below. Without an incoming slot, the edits start from an empty
                // attribute set.
                var attrs = textureSlot?.ToAttributes() ?? new ModelTextureSlot.Attributes();

                // The runtime type of the value decides which field it sets. A null value, or any
                // type not listed here, leaves both Number and Color as they were.
                switch (value)
                {
                    case GH_Boolean val:
                        // A boolean is stored as a number, so true gives 1 and false gives 0.
                        attrs.Number = val.Value ? 1 : 0;
                        break;
                    case GH_Integer val:
                        attrs.Number = val.Value;
                        break;
                    case GH_Number val:
                        attrs.Number = val.Value;
                        break;
                    case GH_Colour val:
                        // The colour is converted to the floating-point colour type that the slot
                        // attributes hold.
                        attrs.Color = new Color4f(val.Value);
                        break;
                }

                // Each optional field is overwritten only when supplied, so values from the
                // incoming slot survive otherwise.
                if (texture != null)
                {
                    attrs.Texture = texture;
                }

                if (enabled.HasValue)
                {
                    attrs.Enabled = enabled;
                }

                if (amount.HasValue)
                {
                    attrs.Amount = amount;
                }

                // Converts the edited attributes back into a slot, and that slot replaces the
                // incoming one for the outputs.
                textureSlot = (ModelTextureSlot)attrs;
            }


            if (textureSlot != null)
            {
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureSlot);
                // Number takes priority over Color. Setting one does not clear the other, so an
                // incoming slot with a colour plus a value of 0.5 still outputs 0.5 here.
                TrySetData<IGH_Goo>(DA, outputs[outputIndex++].Param.Name, () =>
                {
                    if (textureSlot.Number.HasValue)
                    {
                        return new GH_Number(textureSlot.Number.Value);
                    }
                    if (textureSlot.Color.HasValue)
                    {
                        var color = textureSlot.Color.Value;
                        // Converts the stored floating-point colour back to a system colour for
                        // the Grasshopper colour wrapper.
                        return new GH_Colour(color.AsSystemColor());
                    }
                    // A slot with neither a number nor a colour produces a null value output.
                    return null;
                });
                // Texture, Enabled and Amount are passed through as stored, so each may be null
                // when the slot never had it set.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureSlot.Texture);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureSlot.Enabled);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureSlot.Amount);
            }
        }
    }
}
