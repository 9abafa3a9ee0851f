/*
 * Builds or edits a Rhino text dot and splits it back into its parts. SolveInstance reads an
 * optional existing dot plus optional location, primary text, secondary text, height and font.
 * When any of those edit inputs carries a value, it applies them to a shallow duplicate of the
 * incoming dot, or to a new dot if none was given. It then writes the dot and each of its
 * properties to the outputs. The inputs and outputs tables are read by position, so their entry
 * order must match the order of the TryGetData and TrySetData calls.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public class Component_TextDot : ZuiComponent
    {
        /// <summary>
        /// SolveInstance walks this table with a running index, so the entries are read in this
        /// order: dot, location, primary text, secondary text, height, font.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_TextDot() { Name = "Annotation Dot", NickName = "Ad", Description = "The Rhino annotation dot", Optional = true }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Point() { Name = "Location", NickName = "L", Description = "Location of the annotation dot", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Primary Text", NickName = "T", Description = "Primary text to be displayed in the annotation dot", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Secondary Text", NickName = "Tx", Description = "Secondary text for the annotation dot", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer() { Name = "Text Height", NickName = "H", Description = "Text Height", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelFont()  { Name = "Font", NickName = "F", Description = "Typography font", Optional = true }, ParamRelevance.Secondary),
        };

        /// <summary>
        /// Written in the same order as the inputs; the Location output starts hidden.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_TextDot() { Name = "Annotation Dot", NickName = "Ad", Description = "The Rhino annotation dot" }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Point() { Name = "Location", NickName = "L", Description = "Location of the annotation dot", Hidden = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Primary Text", NickName = "T", Description = "Primary text to be displayed in the annotation dot" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Secondary Text", NickName = "Tx", Description = "Secondary text for the annotation dot" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer() { Name = "Text Height", NickName = "H", Description = "Text Height" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelFont() { Name = "Font", NickName = "F", Description = "Typography font" }, ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{2da6cc22-3b17-40ff-909a-162f77a7d532}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("TextDotAttribute");

        public Component_TextDot() : base("Annotation Dot", "Dot", "Annotation Dot", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs { get; } = inputs;

        protected override ParamDefinition[] Outputs { get; } = outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int idx = 0;
            GH_TextDot annotation;
            // Only the dot read can end the solve early; the results of the reads below are
            // ignored, so a failed edit input is simply treated as not given.
            if (!TryGetData(DA, inputs[idx++].Param.Name, out annotation)) return;

            Point3d? location;
            string primaryText;
            string secondaryText;
            int? fontHeight;
            ModelFont font;
            TryGetData(DA, inputs[idx++].Param.Name, out location);
            TryGetData(DA, inputs[idx++].Param.Name, out primaryText);
            TryGetData(DA, inputs[idx++].Param.Name, out secondaryText);
            TryGetData(DA, inputs[idx++].Param.Name, out fontHeight);
            TryGetData(DA, inputs[idx++].Param.Name, out font);

            // A dot can only come from an existing dot or from a point, so text, height or font
            // alone are not enough to produce one.
            var valid = annotation is not null || location.HasValue;
            // When no edit input has a value, any incoming dot goes straight to the outputs
            // unchanged.
            if (AnyHasValue(location, primaryText, secondaryText, fontHeight, font))
            {
                if (!valid)
                {
                    AddRuntimeMessage(
                        GH_RuntimeMessageLevel.Remark,
                        "Assign a point to the 'Location' input to create a new text dot,\r\n" +
                        "or use the 'Annotation Dot' input to modify an existing one.");

                    return;
                }

                // The NaN point is only a placeholder: reaching here without an incoming dot means
                // valid was set by a location, so the location step below always replaces it.
                var value
                    = annotation?.Value.DuplicateShallow() as TextDot ??
                        new TextDot(string.Empty, new Point3d(double.NaN, double.NaN, double.NaN));

                // Each property is written only when its input was given and differs from the
                // current value; null text and missing height or font keep the values already on
                // the copy.
                if (location.HasValue && location.Value != value.Point) value.Point = location.Value;
                if (primaryText is not null && primaryText != value.Text) value.Text = primaryText;
                if (secondaryText is not null && secondaryText != value.SecondaryText) value.SecondaryText = secondaryText;
                if (fontHeight.HasValue && fontHeight.Value != value.FontHeight) value.FontHeight = fontHeight.Value;
                // The font's English quartet name is what gets stored as the dot's face name.
                if (font is not null && font.Value.EnglishQuartetName != value.FontFace) value.FontFace = font.Value.EnglishQuartetName;
                // Wrapping the edited copy in new goo lets every output below read from the edited
                // dot.
                annotation = new GH_TextDot(value);
            }

            // annotation is still null here only when no dot came in and no edit input had a
            // value; in that case no output is set.
            if (annotation is not null)
            {
                // The index restarts at zero so the writes follow the outputs table order.
                idx = 0;
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation);
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation.Location);
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation.PrimaryText);
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation.SecondaryText);
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation.TextHeight);
                TrySetData(DA, outputs[idx++].Param.Name, () => annotation.Font);
            }
        }
    }
}
