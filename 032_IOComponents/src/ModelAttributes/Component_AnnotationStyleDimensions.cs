/*
 * Builds or edits the dimension settings of an annotation style and exposes each setting as its
 * own output. An optional incoming settings object is copied or newly created, and every optional
 * input overrides one property only when it carries a value, while empty inputs keep what the
 * object already holds. Boolean orientation inputs become view or plane orientation, and a string
 * supplies its first character as the decimal separator. After merging, the enum-valued properties
 * are range-checked, and a single bad value stops the solve with a warning before any output is
 * written. Otherwise the settings object and all its properties go out in declared order.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using static Rhino.DocObjects.DimensionStyle;
using System;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Grasshopper component whose parameters come from the static definition tables below and
    /// whose single solve step merges inputs into one dimension settings object.
    /// </summary>
    public class Component_AnnotationStyleDimensions : ZuiComponent
    {
        /// <summary>
        /// Input table, read by SolveInstance in this exact order through a running index.
        /// Inserting or moving an entry means moving the matching TryGetData line too, or each read
        /// gets another parameter's name and type. The enum lists in the descriptions are built
        /// from the enum casts, so the numbers shown to users always match the values that pass
        /// validation. Every input is optional, so an empty one leaves that setting unchanged.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationDimensionSettings(){ Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean(){ Name = $"Text Orientation", NickName = "To", Description = $"Text orientation horizontal to view", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Text Location", NickName = "Tl", Description = $"Text location: {"\r\n"}{(int)TextLocation.AboveDimLine:D}) Text is above dimension line{"\r\n"}{(int)TextLocation.InDimLine:D}) Text is centered in dimension line{"\r\n"}{(int)TextLocation.BelowDimLine:D}) Text is below dimension line", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Text Rotation", NickName = "Tr", Description = $"Text rotation: {"\r\n"}{(int)LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane{"\r\n"}{(int)LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line{"\r\n"}{(int)LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Radial Text Orientation", NickName = "Ro", Description = $"Radial text orientation horizontal to view", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Radial Text Location", NickName = "Rl", Description = $"Radial text location: {"\r\n"}{(int)TextLocation.AboveDimLine:D}) Text is above dimension line{"\r\n"}{(int)TextLocation.InDimLine:D}) Text is centered in dimension line{"\r\n"}{(int)TextLocation.BelowDimLine:D}) Text is below dimension line", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Radial Text Rotation", NickName = "Rr", Description = $"Radial text rotation: {"\r\n"}{(int)LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane{"\r\n"}{(int)LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line{"\r\n"}{(int)LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Dimension Line Extension", NickName = "De", Description = $"Dimension line extension", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Extension Line Extension", NickName = "Ee", Description = $"Extension line extension", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Extension Line Offset", NickName = "Eo", Description = $"Extension line offset", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Enable Fixed Length Extension", NickName = "Fe", Description = $"Enable fixed length extension", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Fixed Extension Length", NickName = "Fl", Description = $"Fixed extension length", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Suppress Extension 1", NickName = "S1", Description = $"Suppress extension 1", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Suppress Extension 2", NickName = "S2", Description = $"Suppress extension 2", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Baseline Spacing", NickName = "Bs", Description = $"Baseline spacing", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Centermark Size", NickName = "Cs", Description = $"Centermark size", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Centermark Type", NickName = "Ct", Description = $"Centermark type: {"\r\n"}{(int)CenterMarkStyle.None:D}) No centermark display{"\r\n"}{(int)CenterMarkStyle.Mark:D}) Mark only{"\r\n"}{(int)CenterMarkStyle.MarkAndLines:D}) Mark and lines to radius", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String(){ Name = $"Decimal Separator", NickName = "S", Description = $"Decimal separator", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Output table mirroring the inputs one for one, without the Optional flag. SolveInstance
        /// writes these in order through its own index, so this order must stay in step with the
        /// TrySetData calls.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationDimensionSettings(){ Name = $"Dimension Settings", NickName = "Ds", Description = $"Dimension Settings" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean(){ Name = $"Text Orientation", NickName = "To", Description = $"Text orientation horizontal to view" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Text Location", NickName = "Tl", Description = $"Text location: {"\r\n"}{(int)TextLocation.AboveDimLine:D}) Text is above dimension line{"\r\n"}{(int)TextLocation.InDimLine:D}) Text is centered in dimension line{"\r\n"}{(int)TextLocation.BelowDimLine:D}) Text is below dimension line" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Text Rotation", NickName = "Tr", Description = $"Text rotation: {"\r\n"}{(int)LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane{"\r\n"}{(int)LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line{"\r\n"}{(int)LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Radial Text Orientation", NickName = "Ro", Description = $"Radial text orientation horizontal to view" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Radial Text Location", NickName = "Rl", Description = $"Radial text location: {"\r\n"}{(int)TextLocation.AboveDimLine:D}) Text is above dimension line{"\r\n"}{(int)TextLocation.InDimLine:D}) Text is centered in dimension line{"\r\n"}{(int)TextLocation.BelowDimLine:D}) Text is below dimension line" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Radial Text Rotation", NickName = "Rr", Description = $"Radial text rotation: {"\r\n"}{(int)LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane{"\r\n"}{(int)LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line{"\r\n"}{(int)LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Dimension Line Extension", NickName = "De", Description = $"Dimension line extension" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Extension Line Extension", NickName = "Ee", Description = $"Extension line extension" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Extension Line Offset", NickName = "Eo", Description = $"Extension line offset" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Enable Fixed Length Extension", NickName = "Fe", Description = $"Enable fixed length extension" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Fixed Extension Length", NickName = "Fl", Description = $"Fixed extension length" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Suppress Extension 1", NickName = "S1", Description = $"Suppress extension 1" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){ Name = $"Suppress Extension 2", NickName = "S2", Description = $"Suppress extension 2" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Baseline Spacing", NickName = "Bs", Description = $"Baseline spacing" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number(){ Name = $"Centermark Size", NickName = "Cs", Description = $"Centermark size" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer(){ Name = $"Centermark Type", NickName = "Ct", Description = $"Centermark type: {"\r\n"}{(int)CenterMarkStyle.None:D}) No centermark display{"\r\n"}{(int)CenterMarkStyle.Mark:D}) Mark only{"\r\n"}{(int)CenterMarkStyle.MarkAndLines:D}) Mark and lines to radius" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String(){ Name = $"Decimal Separator", NickName = "S", Description = $"Decimal separator" }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Places the component in the fourth section of its toolbar panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        /// <summary>
        /// Fixed identity Grasshopper uses to match saved definitions to this component, so
        /// changing it orphans existing placed instances.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{28f6d54b-68cf-4044-a1ff-6949aae1921b}");
        /// <summary>
        /// Icon is loaded by the resource name "DimensionAttribute".
        /// </summary>
        protected override Bitmap Icon => UIUtility.LoadSVG("DimensionAttribute");

        /// <summary>
        /// Display name, nickname, description, category taken from module options, and the
        /// "Annotations" subcategory.
        /// </summary>
        public Component_AnnotationStyleDimensions() : base("Annotation Dimension Settings", "AS-Dimension", "Annotation Style Dimension Settings", ModuleOptions.ComponentsCategory, "Annotations") { }
        /// <summary>
        /// Both properties hand back the shared static tables, so every instance of the component
        /// has the same parameter layout.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Runs once per solve for each set of matched input data. It follows a fixed pipeline of
        /// read, merge, validate and write, and it returns early, with no outputs set, either when
        /// the settings input fails or when any enum property is out of range.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Advanced once per read, so after the settings input it points at Text Orientation,
            // then Text Location, and so on down the input table.
            var paramIndex = 0;

            // 1. Declare placeholder variables and assign initial invalid data.
            //    This way, if the input parameter fails, we can quit the component instance right away.
            if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out Grasshopper.Rhinoceros.Annotations.GH_AnnotationDimensionSettings.Attributes attributes))
            {
                // Nothing has been written yet, so every output stays empty for this solve.
                return;
            }

            // 2. Declare local typed variables and assign input data.
            TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? textOrientation);
            // Integer inputs arrive as nullable enums. A number outside the enum still gets
            // through here, which is why the checks after the merge are needed.
            TryGetData(DA, inputs[paramIndex++].Param.Name, out TextLocation? textLocation);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out LeaderContentAngleStyle? textRotation);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? radialTextOrientation);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out TextLocation? radialTextLocation);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out LeaderContentAngleStyle? radialTextRotation);
            // Numeric settings are read as nullable doubles, so a missing value stays null rather
            // than becoming 0, and 0 can still be set on purpose.
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? dimensionLineExtension);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? extensionLineExtension);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? extensionLineOffset);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? enableFixedExtension);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? fixedExtensionLength);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? suppressExtension1);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? suppressExtension2);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? baselineSpacing);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out double? centermarkSize);
            TryGetData(DA, inputs[paramIndex++].Param.Name, out CenterMarkStyle? centermarkType);
            // Text input is kept as a string, and only its first character is used later.
            TryGetData(DA, inputs[paramIndex++].Param.Name, out string decimalSeparator);

            // 3. Validate data and set it to the attributes.
            attributes ??= new Grasshopper.Rhinoceros.Annotations.GH_AnnotationDimensionSettings.Attributes();

            // True maps to InView and false to InPlane. Null keeps the existing orientation, so a
            // false input overwrites an InView setting while an unconnected input does not.
            attributes.TextOrientation = textOrientation.HasValue ? (textOrientation.Value ? TextOrientation.InView : TextOrientation.InPlane) : attributes.TextOrientation;

            // Same mapping as the plain text orientation, applied to radial dimensions.
            attributes.RadialTextOrientation = radialTextOrientation.HasValue ? (radialTextOrientation.Value ? TextOrientation.InView : TextOrientation.InPlane) : attributes.RadialTextOrientation;

            // A null or empty string leaves the separator as it already is.
            if (string.IsNullOrEmpty(decimalSeparator))
            {
                attributes.DecimalSeparator = attributes.DecimalSeparator;
            }
            else
            {
                // Only the first character counts, so an input of ",." sets the separator to ','.
                attributes.DecimalSeparator = decimalSeparator[0];
            }

            // Each ?? step keeps the incoming property when the input had no value. For example,
            // with TextLocation already InDimLine and nothing on Tl, it stays InDimLine.
            attributes.TextLocation = textLocation ?? attributes.TextLocation;
            attributes.TextAngleType = textRotation ?? attributes.TextAngleType;
            // Numbers are stored as given, with no range or sign check in this method.
            attributes.DimensionLineExtension = dimensionLineExtension ?? attributes.DimensionLineExtension;
            attributes.ExtensionLineExtension = extensionLineExtension ?? attributes.ExtensionLineExtension;
            attributes.ExtensionLineOffset = extensionLineOffset ?? attributes.ExtensionLineOffset;
            // The enable flag and the fixed length are merged on their own, so each can be changed
            // without the other.
            attributes.EnableFixedExtension = enableFixedExtension ?? attributes.EnableFixedExtension;
            attributes.FixedExtensionLength = fixedExtensionLength ?? attributes.FixedExtensionLength;
            attributes.SuppressExtension1 = suppressExtension1 ?? attributes.SuppressExtension1;
            attributes.SuppressExtension2 = suppressExtension2 ?? attributes.SuppressExtension2;
            attributes.BaselineSpacing = baselineSpacing ?? attributes.BaselineSpacing;
            attributes.CentermarkSize = centermarkSize ?? attributes.CentermarkSize;
            // The radial and centermark enum properties are merged late, and all enum values are
            // checked only after the merge is complete.
            attributes.RadialTextLocation = radialTextLocation ?? attributes.RadialTextLocation;
            attributes.RadialTextAngleType = radialTextRotation ?? attributes.RadialTextAngleType;
            attributes.CentermarkStyle = centermarkType ?? attributes.CentermarkStyle;

            // Validation runs on the merged property, not the raw input, so a bad value already
            // carried by the incoming settings is caught as well. Null means unset and passes. For
            // example, an integer 7 on Tl fails Enum.IsDefined if no TextLocation member has that
            // value, and the solve stops here.
            if (attributes.TextLocation != null && !Enum.IsDefined(typeof(TextLocation), (TextLocation)attributes.TextLocation))
            {
                // The message shows the raw integer, so users can compare it against the numbered
                // list in the input description.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid text location value", (int)attributes.TextLocation));
                // Stops at the first invalid property, so later bad values are reported only on a
                // later solve once this one is corrected.
                return;
            }

            // Same check for the text angle type against LeaderContentAngleStyle.
            if (attributes.TextAngleType != null && !Enum.IsDefined(typeof(LeaderContentAngleStyle), (LeaderContentAngleStyle)attributes.TextAngleType))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid text rotation value", (int)attributes.TextAngleType));
                return;
            }

            // Radial text location uses the same TextLocation range as plain text location.
            if (attributes.RadialTextLocation != null && !Enum.IsDefined(typeof(TextLocation), (TextLocation)attributes.RadialTextLocation))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid radial text location value", (int)attributes.RadialTextLocation));
                return;
            }

            // Radial text angle type uses the same LeaderContentAngleStyle range as the plain text
            // rotation.
            if (attributes.RadialTextAngleType != null && !Enum.IsDefined(typeof(LeaderContentAngleStyle), (LeaderContentAngleStyle)attributes.RadialTextAngleType))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid radial text rotation value", (int)attributes.RadialTextAngleType));
                return;
            }

            // Centermark style must name a CenterMarkStyle member, which the description lists as
            // none, mark only, or mark with lines.
            if (attributes.CentermarkStyle != null && !Enum.IsDefined(typeof(CenterMarkStyle), (CenterMarkStyle)attributes.CentermarkStyle))
            {
                // This is the last check, so reaching the output step means all five enum
                // properties are either unset or valid.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid centermark type value", (int)attributes.CentermarkStyle));
                return;
            }

            // 4. Set output data
            var outputIndex = 0;
            // The settings are cast to the general model-data attributes type before being wrapped
            // as goo for the first output. Each value is passed as a delegate together with the
            // output's name from the table.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => ((Grasshopper.Rhinoceros.GH_ModelData.Attributes)attributes).ToGoo());
            // From here each output reads back the merged property, so it shows the value in
            // effect whether it came from an input or from the incoming settings.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.TextOrientation);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.TextLocation);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.TextAngleType);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.RadialTextOrientation);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.RadialTextLocation);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.RadialTextAngleType);
            // Numeric outputs follow the same order as the numeric inputs in the definition
            // tables.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.DimensionLineExtension);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.ExtensionLineExtension);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.ExtensionLineOffset);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.EnableFixedExtension);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.FixedExtensionLength);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.SuppressExtension1);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.SuppressExtension2);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.BaselineSpacing);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.CentermarkSize);
            // Centermark style goes out under the "Centermark Type" output, matching the input
            // that set it.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.CentermarkStyle);
            // Emits the separator character in effect after the merge, either the first character
            // of the input or the value already present.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.DecimalSeparator);
        }
    }
}
