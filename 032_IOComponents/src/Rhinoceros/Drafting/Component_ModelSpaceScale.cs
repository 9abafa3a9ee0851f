/*
 * Reads up to three optional values from the inputs and writes each to the active Rhino document,
 * but only when it is supplied, valid and different from the current setting. It then outputs the
 * document's current settings. SolveInstance reads inputs and writes outputs by looking up
 * parameter names in the static arrays by position, so the two arrays and the read and write order
 * must stay aligned. All document changes are grouped in one undo record, which is closed in a
 * finally block. Outputs are read after the writes, so they show the document's real state even
 * when an input was rejected.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;

namespace IOComponents.Rhinoceros.Drafting
{
    /// <summary>
    /// Represents a component that manages model space scale settings for linetypes and hatch patterns in a Rhinoceros 3D document.
    /// </summary>
    /// <remarks>This component allows users to specify and retrieve the linetype scale, hatch scale, and the
    /// enablement of hatch scaling in the model space. It provides inputs for adjusting these scales and outputs their
    /// current values, facilitating dynamic control over the appearance of linetypes and hatch patterns in 3D
    /// modeling.</remarks>
    public class Component_ModelSpaceScale : ZuiComponent
    {
        /// <summary>
        /// Every input is optional, and an empty input leaves that document setting unchanged.
        /// SolveInstance reads these entries by index, so reordering them changes which value goes
        /// to which setting.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Number()
            {
                Name = "Linetype Scale",
                NickName = "Ls",
                Description = "The model space linetype scale factor",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Hatch Scale",
                NickName = "Hs",
                Description = "The model space hatch pattern scale factor",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Hatch Scale Enabled",
                NickName = "Se",
                Description = "Is hatch pattern scaling enabled in model space.",
                Optional = true
            }, ParamRelevance.Primary)

        };

        /// <summary>
        /// These mirror the inputs in order, so the value read from an input is reported back
        /// through the output at the same position.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Number()
            {
                Name = "Linetype Scale",
                NickName = "Ls",
                Description = "The model space linetype scale factor",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Hatch Scale",
                NickName = "Hs",
                Description = "The model space hatch pattern scale factor",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Hatch Scale Enabled",
                NickName = "Se",
                Description = "Is hatch pattern scaling enabled in model space.",
            }, ParamRelevance.Primary)

        };
        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

        /// <inheritdoc/>
        public override Guid ComponentGuid => new Guid("{accca90f-6fb7-4c68-b8f4-dcfa3a68dd6c}");

        /// <inheritdoc/>
        protected override Bitmap Icon => BitmapExtension.LoadSVG("DraftingModelSpaceScale");

        /// <inheritdoc/>
        public Component_ModelSpaceScale() : base
        (
            "Model Space Scale",
            "Ms-Scale",
            "Get or set the model space scale factor for linetypes and/or hatch patterns.",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.DraftingSubcategory
        )
        {
        }

        /// <inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The index is advanced after each read, so the three reads below must stay in the
            // same order as the inputs array.
            int inputIndex = 0;
            // A false result from TryGetData ends the solve before anything in the document is
            // changed or any output is set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out double? linetypeScale)) { return; }
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out double? hatchScale)) { return; }
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? hatchScalingEnabled)) { return; }

            // Without an active document there is nothing to read or change, so the component
            // returns with no outputs.
            var document = Instances.ActiveRhinoDoc;
            if (document is null) { return; }

            // The record is named after the component, so all three setting changes undo as a
            // single step.
            uint record = document.BeginUndoRecord(Name);
            try
            {
                // Zero, negative or near-zero scales are ignored. For example, an input of 0 or -2
                // is not greater than SqrtEpsilon, so the current linetype scale is kept. A value
                // equal to the current one is skipped, which avoids a needless write.
                if (linetypeScale != null && linetypeScale > Rhino.RhinoMath.SqrtEpsilon && 
                    linetypeScale != document.Linetypes.LinetypeScale)
                {
                    document.Linetypes.LinetypeScale = linetypeScale.Value;
                }
                if (hatchScale != null && hatchScale > Rhino.RhinoMath.SqrtEpsilon && 
                    hatchScale != document.ModelSpaceHatchScale)
                {
                    document.ModelSpaceHatchScale = hatchScale.Value;
                }
                // The flag is only written when it differs from the document's current value.
                if (hatchScalingEnabled != null && hatchScalingEnabled != document.ModelSpaceHatchScalingEnabled)
                {
                    document.ModelSpaceHatchScalingEnabled = hatchScalingEnabled.Value;
                }
            }
            finally
            {
                // Closing the record in finally means it is ended even if one of the setters
                // throws.
                document.EndUndoRecord(record);
            }

            int outputIndex = 0;
            // The values are read after the writes above. A rejected input, such as a linetype
            // scale of 0, therefore produces the unchanged existing scale here, not the input
            // value.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => document.Linetypes.LinetypeScale);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => document.ModelSpaceHatchScale);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => document.ModelSpaceHatchScalingEnabled);
        }
    }
}
