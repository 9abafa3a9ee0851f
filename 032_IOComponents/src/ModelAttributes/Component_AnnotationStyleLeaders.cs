/*
 * Builds or edits an annotation style's leader settings. An optional incoming settings object is
 * taken as the base, or a fresh one if none is given, and each supplied curve-type, landing,
 * orientation or alignment value overrides the matching field. The static input and output tables
 * fix the parameter order that SolveInstance walks with a running index, so their order and its
 * reads and writes must stay in step. After merging, the enum-backed fields are checked against
 * their enums, and only a fully valid result is written out: the settings object first, then each
 * field as a plain value.
 */
using System;
using Rhino.DocObjects;
using static Rhino.DocObjects.DimensionStyle;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Annotation Style Leader Settings component
    /// </summary>
    public class Component_AnnotationStyleLeaders : ZuiComponent
    {
        /// <summary>
        /// gets the exposure of the component
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// gets the unique ID for the class
        /// </summary>
        public override Guid ComponentGuid => new Guid("{ba19c081-5242-47f7-9555-caea0467a3e6}");

        /// <summary>
        /// gets the icon for the component
        /// </summary>
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("LeaderSettingsAttribute");

        /// <summary>
        /// initializes a new instance of the class
        /// </summary>
        public Component_AnnotationStyleLeaders()
            : base("Annotation Leader Settings", "AS-Leaders", "Annotation Style Leader Settings", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        /// <summary>
        /// gets the input parameters
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// Input table, read by SolveInstance strictly in this order through Inputs[index++].
        /// Inserting, removing or reordering an entry shifts every later read onto the wrong
        /// parameter. Every entry is optional, so any input may be left empty. The ":D" format
        /// writes each enum member's numeric value into the description, so the numbers users are
        /// told to enter always match the enum. For example, the curve-type text lists
        /// LeaderCurveStyle.None, Polyline and Spline by their underlying numbers.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_AnnotationLeaderSettings() { Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings", Optional = true },
                ParamRelevance.Binding),

            new ParamDefinition(
                new Param_Integer() { Name = "Leader Curve Type", NickName = "Ct", Description =
                    $"Leader curve type: \r\n" +
                    $"{LeaderCurveStyle.None:D}) None\r\n" +
                    $"{LeaderCurveStyle.Polyline:D}) Polyline\r\n" +
                    $"{LeaderCurveStyle.Spline:D}) Spline", Optional = true },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Boolean() { Name = "Has Landing", NickName = "Hl", Description = "Has landing", Optional = true },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Number() { Name = "Landing Length", NickName = "Ll", Description = "Landing length", Optional = true },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer() { Name = "Leader Text Orientation", NickName = "To", Description =
                    $"Text orientation: \r\n" +
                    $"{LeaderContentAngleStyle.Horizontal:D}) Horizontal - Text is horizontal in the annotation object's plane\r\n" +
                    $"{LeaderContentAngleStyle.Aligned:D}) Aligned - Text is aligned with last leader direction or dimension line\r\n" +
                    $"{LeaderContentAngleStyle.Rotated:D}) Custom - Text is rotated using an explicit angle", Optional = true },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer()
                {
                    Name = "Horizontal Text Alignment",
                    NickName = "Ha",
                    Description =
                    $"Horizontal text alignment: \r\n" +
                    $"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n" +
                    $"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n" +
                    $"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n" +
                    $"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\n" +
                    $"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left.",
                    Optional = true
                },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer()
                {
                    Name = "Vertical Text Alignment",
                    NickName = "Va",
                    Description =
                    $"Vertical text alignment: \r\n" +
                    $"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.MiddleOfTop:D}) Middle of first line - Attach to middle of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.BottomOfTop:D}) Bottom of first line - Attach to baseline of first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.MiddleOfBottom:D}) Middle of last line - Attach to the basline of the last line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.BottomOfBoundingBox:D}) Bottom of bounding box - Attach to the bottom of the bounding box of the visible glyphs\r\n",
                    Optional = true
                },
                ParamRelevance.Primary),
        };

        /// <summary>
        /// gets the output parameters
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;
        /// <summary>
        /// Output table mirroring the input table entry for entry, so a value read from the Nth
        /// input comes back on the Nth output. SolveInstance writes these by position as well, so
        /// this order must stay aligned with its TrySetData sequence.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(
                new Param_AnnotationLeaderSettings() { Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings" },
                ParamRelevance.Binding),

            new ParamDefinition(
                new Param_Integer() { Name = "Leader Curve Type", NickName = "Ct", Description =
                    $"Leader curve type: \r\n" +
                    $"{LeaderCurveStyle.None:D}) None\r\n" +
                    $"{LeaderCurveStyle.Polyline:D}) Polyline\r\n" +
                    $"{LeaderCurveStyle.Spline:D}) Spline" },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Boolean() { Name = "Has Landing", NickName = "Hl", Description = "Has landing" },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Number() { Name = "Landing Length", NickName = "Ll", Description = "Landing length" },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer() { Name = "Leader Text Orientation", NickName = "To", Description =
                    $"Text orientation: \r\n" +
                    $"{LeaderContentAngleStyle.Horizontal:D}) Horizontal - Text is horizontal in the annotation object's plane\r\n" +
                    $"{LeaderContentAngleStyle.Aligned:D}) Aligned - Text is aligned with last leader direction or dimension line\r\n" +
                    $"{LeaderContentAngleStyle.Rotated:D}) Custom - Text is rotated using an explicit angle" },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer()
                {
                    Name = "Horizontal Text Alignment",
                    NickName = "Ha",
                    Description =
                    $"Horizontal text alignment: \r\n" +
                    $"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n" +
                    $"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n" +
                    $"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n" +
                    $"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\n" +
                    $"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left." +
                    $""
                },
                ParamRelevance.Primary),

            new ParamDefinition(
                new Param_Integer()
                {
                    Name = "Vertical Text Alignment",
                    NickName = "Va",
                    Description =
                    $"Vertical text alignment: \r\n" +
                    $"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.MiddleOfTop:D}) Middle of first line - Attach to middle of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.BottomOfTop:D}) Bottom of first line - Attach to baseline of first line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.MiddleOfBottom:D}) Middle of last line - Attach to the basline of the last line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed)\r\n" +
                    $"{TextVerticalAlignment.BottomOfBoundingBox:D}) Bottom of bounding box - Attach to the bottom of the bounding box of the visible glyphs\r\n"
                },
                ParamRelevance.Primary),
        };

        /// <summary>
        /// the solve instance method.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running position into Inputs, advanced after each read; it is reset to zero before
            // the outputs are written so the same counter walks Outputs.
            var index = 0;

            // inputs
            if (!TryGetData(DA, Inputs[index++].Param.Name, out GH_AnnotationLeaderSettings.Attributes leaderSettingsAttribute))
                return;

            // The result of this read and the following ones is ignored. An input that yields no
            // value leaves its nullable null, which later means "keep the base value".
            TryGetData(DA, Inputs[index++].Param.Name, out LeaderCurveStyle? leaderCurveType);

            TryGetData(DA, Inputs[index++].Param.Name, out bool? hasLanding);

            TryGetData(DA, Inputs[index++].Param.Name, out double? landingLength);

            TryGetData(DA, Inputs[index++].Param.Name, out LeaderContentAngleStyle? leaderContentAngleType);

            TryGetData(DA, Inputs[index++].Param.Name, out TextHorizontalAlignment? horizontalTextAlignment);

            TryGetData(DA, Inputs[index++].Param.Name, out TextVerticalAlignment? verticalTextAlignment);

            // Negative landing lengths are clamped to zero, so an input of -2.5 becomes 0.0. The
            // lifted comparison is false for null, so an empty input stays null. Only the input
            // value is clamped here; a negative length already stored in the incoming settings
            // passes through the merge unchanged.
            if (landingLength < 0.0)
                landingLength = 0.0;

            // When no settings object was supplied, a new default Attributes instance is the base.
            // That way the overrides below always have an object to write into.
            var attr = leaderSettingsAttribute ?? new GH_AnnotationLeaderSettings.Attributes();
            // Each field takes the input value when one was given and otherwise keeps the base
            // object's value. With no settings input and only Ct supplied, the result holds just
            // that curve type, and the rest are whatever a new Attributes holds.
            attr.LeaderCurveType = leaderCurveType ?? attr.LeaderCurveType;
            attr.LeaderHasLanding = hasLanding ?? attr.LeaderHasLanding;
            attr.LeaderLandingLength = landingLength ?? attr.LeaderLandingLength;
            attr.LeaderContentAngleType = leaderContentAngleType ?? attr.LeaderContentAngleType;
            attr.LeaderTextHorizontalAlignment = horizontalTextAlignment ?? attr.LeaderTextHorizontalAlignment;
            attr.LeaderTextVerticalAlignment = verticalTextAlignment ?? attr.LeaderTextVerticalAlignment;

            // more checks to be sure of valid values
            if (attr.LeaderCurveType.HasValue && !Enum.IsDefined(typeof(LeaderCurveStyle), attr.LeaderCurveType))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)attr.LeaderCurveType.Value}' is not a valid leader curve type value");
            else if (attr.LeaderContentAngleType.HasValue && !Enum.IsDefined(typeof(LeaderContentAngleStyle), attr.LeaderContentAngleType))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)attr.LeaderContentAngleType.Value}' is not a valid text orientation value");
            else if (attr.LeaderTextHorizontalAlignment.HasValue && !Enum.IsDefined(typeof(TextHorizontalAlignment), attr.LeaderTextHorizontalAlignment))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)attr.LeaderTextHorizontalAlignment.Value}' is not a valid horizontal text alignment value");
            else if (attr.LeaderTextVerticalAlignment.HasValue && !Enum.IsDefined(typeof(TextVerticalAlignment), attr.LeaderTextVerticalAlignment))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)attr.LeaderTextVerticalAlignment.Value}' is not a valid vertical text alignment value");
            else
            {
                // outputs
                index = 0;

                // The merged settings object is passed as a delegate rather than a computed value;
                // the remaining outputs follow the same pattern in table order.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.ToGoo());

                // A set curve type is cast to int, giving the same number the description lists.
                // An unset one becomes a null int? instead.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderCurveType == null ? (int?)null : (int)attr.LeaderCurveType);

                // The landing flag is passed as stored; after the merge it is the input value if
                // one was supplied, otherwise the base object's value.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderHasLanding);

                // The landing length is output as stored after the merge. An input value has been
                // clamped to zero or more, but a length taken from the incoming settings is passed
                // on as it was.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderLandingLength);

                // Text orientation is converted the same way as curve type: null stays null,
                // otherwise the enum's numeric value is output.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderContentAngleType == null ? (int?)null : (int)attr.LeaderContentAngleType);

                // Horizontal alignment output as its enum number, or null when unset. This reaches
                // the output only if the validation chain found every enum field defined.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderTextHorizontalAlignment == null ? (int?)null : (int)attr.LeaderTextHorizontalAlignment);

                // Vertical alignment output as its enum number, or null when unset. This is the
                // last entry of the output table, so any new output must be added to both the
                // table and this sequence at matching positions.
                TrySetData(DA, Outputs[index++].Param.Name, () => attr.LeaderTextVerticalAlignment == null ? (int?)null : (int)attr.LeaderTextVerticalAlignment);
            }
        }
    }
}
