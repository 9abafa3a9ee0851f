/*
 * Builds or edits annotation tolerance settings as a Grasshopper component. An optional incoming
 * settings value is the base, and each supplied format, resolution, upper or lower value or height
 * scale overrides the matching field. The merged settings and each field are then written back
 * out. Inputs and outputs are declared in two static arrays, and SolveInstance reads and writes
 * them by stepping an index through those arrays, so each array's order must match the order of
 * its reads or writes. Height scale enters and leaves as a percentage but is stored as a fraction.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
    public class Component_AnnotationStyleTolerances : ZuiComponent
    {
        #region Component
        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{3cfd77d3-30d0-45f6-adeb-ea8defed58d3}");
        protected override Bitmap Icon => UIUtility.LoadSVG("ToleranceAttribute");

        public Component_AnnotationStyleTolerances()
          : base("Annotation Tolerance Settings", "AS-Tolerance",
            "Annotation Style Tolerance Settings",
            ModuleOptions.ComponentsCategory, "Annotations") { }
        #endregion

        #region Inputs
        /// <summary>
        /// SolveInstance reads these by position through an incrementing index, so reordering
        /// entries here also requires reordering the TryGetData calls. Every entry is optional, so
        /// a missing value keeps the base setting.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationToleranceSettings() {
                Name        = "Tolerance Settings",
                NickName    = "Ts",
                Description = "Tolerance Settings",
                Optional    = true,
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Integer() {
                Name        = "Tolerance Format",
                NickName    = "Tf",
                Description = "Tolerance format: \r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.None:D}) None - no tolerance display\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Symmetrical:D}) Symmetrical - symmetrical +/- tolerance\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Deviation:D}) Deviation - distance +tol, -tol\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Limits:D}) Limits - distance with upper and lower limits\r\n",
                Optional    = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Integer() {
                Name        = "Tolerance Resolution",
                NickName    = "Tr",
                Description = "Tolerance resolution",
                Optional    = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Integer() {
                Name        = "Alt. Tolerance Resolution",
                NickName    = "Ar",
                Description = "Alternate tolerance resolution",
                Optional    = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Upper Value",
                NickName    = "Uv",
                Description = "Tolerance upper value",
                Optional    = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Lower Value",
                NickName    = "Lv",
                Description = "Tolerance lower value",
                Optional    = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Height Scale",
                NickName    = "Hs",
                Description = "Tolerance height scale (percentage)",
                Optional    = true,
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// The base class gets the input layout from the shared static array, so every instance of
        /// the component uses the same definitions.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        #endregion

        #region Outputs
        /// <summary>
        /// Mirrors the inputs in the same order, so each edited field can be read back on the
        /// output with the same name; the output writes in SolveInstance depend on this order.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationToleranceSettings() {
                Name        = "Tolerance Settings",
                NickName    = "Ts",
                Description = "Tolerance Settings",
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Integer() {
                Name        = "Tolerance Format",
                NickName    = "Tf",
                Description = "Tolerance format: \r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.None:D}) None - no tolerance display\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Symmetrical:D}) Symmetrical - symmetrical +/- tolerance\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Deviation:D}) Deviation - distance +tol, -tol\r\n" +
                    $"{DimensionStyle.ToleranceDisplayFormat.Limits:D}) Limits - distance with upper and lower limits\r\n",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Integer() {
                Name        = "Tolerance Resolution",
                NickName    = "Tr",
                Description = "Tolerance resolution",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Integer() {
                Name        = "Alt. Tolerance Resolution",
                NickName    = "Ar",
                Description = "Alternate tolerance resolution",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Upper Value",
                NickName    = "Uv",
                Description = "Tolerance upper value",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Lower Value",
                NickName    = "Lv",
                Description = "Tolerance lower value",
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number() {
                Name        = "Tolerance Height Scale",
                NickName    = "Hs",
                Description = "Tolerance height scale (percentage)",
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// The base class gets the output layout from the shared static array, just as it does for
        /// the inputs.
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;
        #endregion

        #region Computing
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var inIndex = 0;
            // When the settings input cannot be read, the solve ends here and writes no outputs.
            if (!TryGetData(DA, inputs[inIndex++].Param.Name, out GH_AnnotationToleranceSettings.Attributes settings)) return;
            // The integer input lands directly in a nullable enum, so any integer is accepted here
            // and range-checked only after merging.
            TryGetData(DA, inputs[inIndex++].Param.Name, out DimensionStyle.ToleranceDisplayFormat?   toleranceFormat);
            TryGetData(DA, inputs[inIndex++].Param.Name, out int?    tolRes);
            TryGetData(DA, inputs[inIndex++].Param.Name, out int?    tolAltRes);
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? tolUpp);
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? tolLow);
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? tolScale);

            // Lifted comparisons on nullable values are false for null, so a missing resolution
            // stays null, while for example -3 becomes 0.
            if (tolRes < 0) tolRes = 0;
            if (tolAltRes < 0) tolAltRes = 0;
            // A negative percentage clamps to 0; a null scale passes through unchanged.
            if (tolScale < 0.0) tolScale = 0.0;

            // With no incoming settings, a fresh default object becomes the base that the field
            // overrides are applied to.
            var attributes  = settings ?? new GH_AnnotationToleranceSettings.Attributes();

            // Each ?? keeps the base field when its input was not supplied, so only the given
            // values change.
            attributes.ToleranceResolution            = tolRes            ?? attributes.ToleranceResolution;
            attributes.AlternateToleranceResolution   = tolAltRes          ?? attributes.AlternateToleranceResolution;
            attributes.ToleranceUpperValue            = tolUpp            ?? attributes.ToleranceUpperValue;
            attributes.ToleranceLowerValue            = tolLow            ?? attributes.ToleranceLowerValue;
            attributes.ToleranceFormat                = toleranceFormat   ?? attributes.ToleranceFormat;
            // Converts the input percentage into a stored fraction: 50 becomes 0.5. A missing
            // input keeps the existing stored value instead.
            attributes.ToleranceHeightScale           = tolScale is null ? attributes.ToleranceHeightScale : tolScale * 0.01;

            // Checked after merging, so an undefined format from either the input or the incoming
            // settings is caught. For example, 7 is not a defined value, so the solve stops here
            // with an error and produces no outputs. A null format skips the check.
            if (attributes.ToleranceFormat != null && !Enum.IsDefined(typeof(DimensionStyle.ToleranceDisplayFormat), attributes.ToleranceFormat))
            {
                // The cast shows the raw number, since an undefined enum value has no name to
                // display.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)attributes.ToleranceFormat}' is not a valid tolerance format value");
                return;
            }

            // Writes go in the same order as the outputs array, so this index must advance once
            // per output.
            var outIndex = 0;
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>                           attributes.ToGoo());
            // Casting to int? matches the integer output and lets a null format stay null.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => (int?) attributes.ToleranceFormat);
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>       attributes.ToleranceResolution);
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>       attributes.AlternateToleranceResolution);
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>       attributes.ToleranceUpperValue);
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>       attributes.ToleranceLowerValue);
            // Converts the stored fraction back to a percentage for output: 0.5 becomes 50. A null
            // scale stays null through the multiplication.
            TrySetData(DA, outputs[outIndex++].Param.Name, () =>       attributes.ToleranceHeightScale * 100.0);
        }
        #endregion
    }
}
