/*
 * A Grasshopper component that takes a render texture, optionally overwrites its color-adjustment
 * fields from the optional inputs, and outputs the texture along with the current value of each
 * adjustment field. SolveInstance reads the texture and then each optional input, walking the
 * inputs array by index. If the texture supports adjustment, it writes only the supplied values
 * into the texture's field collection. It then rebuilds a texture from the edited attributes and
 * reads every field back out in outputs-array order. Both arrays share their index order with
 * those read and write sequences, so reordering one means reordering the matching code.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.Render;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Grasshopper component that edits and reports the texture color-adjustment fields, with its
    /// parameter layout supplied through ZuiComponent's Inputs and Outputs.
    /// </summary>
    public class Component_TextureColorAdjustment : ZuiComponent
    {
        /// <summary>
        /// Index 0 is the texture and the only binding input; every other input is optional.
        /// SolveInstance looks inputs up by Name, not NickName, and in this exact order. Hue Shift
        /// is an angle parameter shown in degrees, and Validator.Error applies its Minimum and
        /// Maximum.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean() { Name = "Clamp", NickName = "C", Description = "Clamp", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Scale to Clamp Range", NickName = "S", Description = "Scale to Clamp Range", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Clamp Minimum", NickName = "Mn", Description = "Clamp Minimum", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Clamp Maximum", NickName = "Mx", Description = "Clamp Maximum", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Invert", NickName = "I", Description = "Invert", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Grayscale", NickName = "G", Description = "Grayscale", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Multiplier", NickName = "M", Description = "Multiplier", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Gain", NickName = "G", Description = "Gain", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Saturation", NickName = "S", Description = "Saturation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Gamma", NickName = "Ga", Description = "Gamma", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Hue Shift", NickName = "H", Description = "Hue Shift", Optional = true, AngleParameter = true, UseDegrees = true, Minimum = 0.0, Maximum = 1.0, Validate = Param_Number.Validator.Error }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Outputs mirror the inputs one-for-one but carry no optional flags or validation, since
        /// they only report values read back from the resulting texture.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean() { Name = "Clamp", NickName = "C", Description = "Clamp" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Scale to Clamp Range", NickName = "S", Description = "Scale to Clamp Range" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Clamp Minimum", NickName = "Mn", Description = "Clamp Minimum" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Clamp Maximum", NickName = "Mx", Description = "Clamp Maximum" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Invert", NickName = "I", Description = "Invert" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean() { Name = "Grayscale", NickName = "G", Description = "Grayscale" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Multiplier", NickName = "M", Description = "Multiplier" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Gain", NickName = "G", Description = "Gain" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Saturation", NickName = "S", Description = "Saturation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Gamma", NickName = "Ga", Description = "Gamma" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Hue Shift", NickName = "H", Description = "Hue Shift", AngleParameter = true, UseDegrees = true }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Fixed Guid that Grasshopper uses to identify this component type in saved definitions.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{76e0e2a8-894c-4e5e-8a1e-213ba2d60565}");

        protected override Bitmap Icon => Resources.RenderColorAdjustment2_24x24;

        public Component_TextureColorAdjustment()
          : base("Texture Color Adjustment", "Color Adjust", "Texture Color Adjustment", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Edits a copy of the texture's attributes rather than the incoming texture, then emits
        /// the rebuilt texture and its field values.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Without a texture there is nothing to edit or report, so no outputs are set.
            if (!TryGetData(DA, inputs[0].Param.Name, out ModelRenderTexture texture))
                return;

            // Starts at 1 to skip the texture; each post-increment advances to the next input, so
            // these calls must stay in the same order as the inputs array.
            int iInput = 1;
            TryGetData(DA, inputs[iInput++].Param.Name, out bool? clamp);
            TryGetData(DA, inputs[iInput++].Param.Name, out bool? scaleToClampRange);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? clampMin);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? clampMax);
            TryGetData(DA, inputs[iInput++].Param.Name, out bool? invert);
            TryGetData(DA, inputs[iInput++].Param.Name, out bool? grayscale);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? multiplier);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? gain);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? saturation);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? gamma);
            // Hue shift goes through TryGetRadians instead of TryGetData, matching the angle
            // setting on its parameter.
            TryGetRadians(DA, inputs[iInput++].Param.Name, out double? hueShift);

            // Only when at least one optional input was supplied is the texture edited; otherwise
            // it passes straight to the outputs unchanged.
            if (AnyHasValue(invert, grayscale, clamp, scaleToClampRange, clampMin, clampMax, multiplier, gain, saturation, gamma, hueShift))
            {
                // A null texture falls back to fresh attributes, which then go through the null
                // RenderTexture check below.
                var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
                if (attributes.RenderTexture == null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input texture is null");
                    return;
                }

                var renderContent = attributes.RenderTexture;
                // Bit-mask test for the Adjustment style flag. Textures without it get a warning
                // and no outputs at all, not even the unedited texture.
                if ((renderContent.Styles & RenderContentStyles.Adjustment) != RenderContentStyles.Adjustment)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input texture does not support color adjustments");
                    return;
                }

                // Only supplied values are written, so unspecified fields keep their existing
                // values. If Fields is null, the null-conditional call skips every write without
                // an error.
                if (invert.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-invert", invert.Value);
                if (grayscale.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-grayscale", grayscale.Value);
                if (clamp.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-clamp", clamp.Value);
                if (scaleToClampRange.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-scale-to-clamp", scaleToClampRange.Value);
                // Clamp minimum and maximum are each limited to 0..1 independently, for example
                // 1.5 becomes 1.0 and -0.2 becomes 0.0.
                if (clampMin.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-clamp-min", RhinoMath.Clamp(clampMin.Value, 0.0, 1.0));
                if (clampMax.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-clamp-max", RhinoMath.Clamp(clampMax.Value, 0.0, 1.0));
                // Multiplier and saturation are written as given, with no range limit.
                if (multiplier.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-multiplier", multiplier.Value);
                // Gain is limited to 0..1, so 2.0 is stored as 1.0.
                if (gain.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-gain", RhinoMath.Clamp(gain.Value, 0.0, 1.0));
                if (saturation.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-saturation", saturation.Value);
                // Gamma is limited to 0.2..3.0, so 0 is stored as 0.2 and 5 as 3.0.
                if (gamma.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-gamma", RhinoMath.Clamp(gamma.Value, 0.2, 3.0));
                if (hueShift.HasValue) renderContent.Fields?.Set("rdk-texture-adjust-hue-shift", hueShift.Value);

                // Rebuilds model data from the edited attributes. The as-cast yields null if the
                // result is not a ModelRenderTexture, which skips all outputs below.
                texture = attributes.ToModelData() as ModelRenderTexture;
            }

            // Outputs are only set when a texture exists, either the untouched input or the
            // rebuilt one.
            if (texture != null)
            {
                // Post-increments walk the outputs array in order, so each line must stay aligned
                // with the output it fills.
                int iOutput = 0;
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture);
                // Values are passed as lambdas so TrySetData evaluates them itself. default(bool?)
                // supplies null as the fallback when the field is absent.
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-adjust-clamp", default(bool?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-adjust-scale-to-clamp", default(bool?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-clamp-min", default(double?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-clamp-max", default(double?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-adjust-invert", default(bool?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-adjust-grayscale", default(bool?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-multiplier", default(double?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-gain", default(double?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-saturation", default(double?)));
                TrySetData(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-gamma", default(double?)));
                // Hue shift is emitted through TrySetRadians, mirroring how it was read through
                // TryGetRadians.
                TrySetRadians(DA, outputs[iOutput++].Param.Name, () => texture.GetFieldValue<double>("rdk-texture-adjust-hue-shift", default(double?)));
            }
        }
    }
}
