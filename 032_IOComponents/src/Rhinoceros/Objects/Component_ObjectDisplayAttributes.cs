/*
 * Builds or edits an object's display attributes from optional parts and reports the result split
 * back into those same parts. SolveInstance takes the attributes of the incoming display, or fresh
 * attributes when none arrives. It then overrides colour, mode and isocurve density only where an
 * input supplies a value. All four outputs are written from that one updated attributes object, in
 * the order of the outputs array.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using END = Grasshopper.Rhinoceros.ModelData;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectDisplayAttributes : ZuiComponent
    {
        #region Inputs / Outputs

        /// <summary>
        /// Read in SolveInstance by an incrementing index, so this order must match the order of
        /// the TryGetData calls there.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ObjectDisplay
                {
                    Name = "Display",
                    NickName = "Ds",
                    Description = "Object Display Attributes",
                    Optional = true
                }
            ),
            new ParamDefinition
            (
                new Param_ObjectDisplayColor
                {
                    Name = "Display Colour",
                    NickName = "Dc",
                    Description = "Object Display Colour",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectDisplayMode
                {
                    Name = "Display Mode",
                    NickName = "Dm",
                    Description = "Object Display Mode",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer
                {
                    Name = "Isocurve Density",
                    NickName = "Id",
                    Description = "Isocurve Density. A negative value will disable the isocurve display.",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
        };

        /// <summary>
        /// Mirrors the inputs so the component can both compose and decompose display attributes.
        /// The writes in SolveInstance follow this order by index.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ObjectDisplay
                {
                    Name = "Display",
                    NickName = "Ds",
                    Description = "Object Display Attributes",
                }
            ),
            new ParamDefinition
            (
                new Param_ObjectDisplayColor
                {
                    Name = "Display Colour",
                    NickName = "Dc",
                    Description = "Object Display Colour"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectDisplayMode
                {
                    Name = "Display Mode",
                    NickName = "Dm",
                    Description = "Object Display Mode"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer
                {
                    Name = "Isocurve Density",
                    NickName = "Id",
                    Description = "Isocurve Density. A negative value will disable the isocurve display.",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
        };

        #endregion

        #region ZuiComponent interface

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <summary>
        /// Grasshopper identifies the component in saved definitions by this GUID, so it must stay
        /// fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{e843424b-2b2e-4a3f-8528-18e3c188a474}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("DisplayAttribute");

        public Component_ObjectDisplayAttributes()
            : base
            (
                "Display Attributes",
                "Display",
                "Object display attributes",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ObjectDisplayAttributes
            )
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            // Only a failed read of Display stops the solve. The later reads ignore their return
            // value, and each value is applied below only when it is non-null or has a value.
            if(!TryGetData(DA, inputs[inputIndex++].Param.Name, out ObjectDisplay displayAttributes))
                return;

            TryGetData(DA, inputs[inputIndex++].Param.Name, out ObjectDisplayColor displayColor);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelDisplayMode modelDisplayMode);
            // Nullable so the update below can leave the existing density untouched when no value
            // is set, while an explicit 0 or negative value is still applied.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out int? wireDensity);

            // With no incoming display, default attributes serve as the base, so a lone colour or
            // mode input still produces a full attribute set.
            var updatedDisplayAttributes = displayAttributes?.ToAttributes() ?? new ObjectDisplay.Attributes();

            // The explicit conversion turns the display colour into the value type that the
            // attributes store.
            if (!(displayColor is null))
                updatedDisplayAttributes.Color = (ObjectDisplayColor.Value) displayColor;

            if (!(modelDisplayMode is null))
                updatedDisplayAttributes.Mode = modelDisplayMode;

            if (wireDensity.HasValue)
                updatedDisplayAttributes.WireDensity = wireDensity.Value;

            int outputIndex = 0;
            // Outputs read from the updated attributes, so a part with no input reports the base
            // value carried from the incoming display.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => updatedDisplayAttributes);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => updatedDisplayAttributes.Color);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => updatedDisplayAttributes.Mode);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => updatedDisplayAttributes.WireDensity);
        }

        #endregion
    }
}
