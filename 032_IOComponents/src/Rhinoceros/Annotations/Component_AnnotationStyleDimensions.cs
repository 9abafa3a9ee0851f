/*
 * Grasshopper component that takes optional annotation dimension settings, lays any separately
 * supplied dimension values over them, and outputs the merged settings together with each of their
 * fields. SolveInstance reads the inputs by parameter name in the order of the inputs array and
 * checks the enum-typed values. It then copies the settings into an Attributes object, writes each
 * supplied value over it and converts it back to settings. Fields left unset keep the incoming
 * value, and with no override at all the incoming settings pass through unchanged. The outputs
 * mirror the inputs, so one component both builds and breaks apart dimension settings.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using System;
using static Grasshopper.Rhinoceros.Annotations.AnnotationDimensionSettings;
using static Rhino.DocObjects.DimensionStyle;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Grasshopper component whose parameter lists are the static arrays below; its only logic is
    /// SolveInstance.
    /// </summary>
    public class Component_AnnotationStyleDimensions : ZuiComponent
    {
        #region Params
        /// <summary>
        /// Input parameters, in the order SolveInstance reads them with a running index, so adding
        /// or reordering an entry means changing the matching TryGetData line too. Only the first
        /// entry, the settings themselves, is a Binding parameter; every override is Primary and
        /// Optional, so an unconnected input simply leaves that field as it was. The integer
        /// descriptions format enum members with ":D", so the numbers a user sees always match the
        /// enum's underlying values.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
          new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings", Optional = true }, ParamRelevance.Binding),
          new ParamDefinition(new Param_Boolean { Name = "View Oriented", NickName = "Vo", Description = "Text orientated to view", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Text Location", NickName = "Tl", Description = $"Text location: \r\n{TextLocation.AboveDimLine:D}) Text is above dimension line\r\n{TextLocation.InDimLine:D}) Text is centered in dimension line\r\n", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Text Rotation", NickName = "Tr", Description = $"Text rotation: \r\n{LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane\r\n{LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line\r\n{LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Radial View Oriented", NickName = "Ro", Description = "Radial text orientation horizontal to view", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Radial Text Location", NickName = "Rl", Description = $"Radial text location: \r\n{TextLocation.AboveDimLine:D}) Text is above dimension line\r\n{TextLocation.InDimLine:D}) Text is centered in dimension line\r\n", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Radial Text Rotation", NickName = "Rr", Description = $"Radial text rotation: \r\n{LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane\r\n{LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line\r\n{LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Dimension Line Extension", NickName = "De", Description = "Dimension line extension", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Extension Line Extension", NickName = "Ee", Description = "Extension line extension", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Extension Line Offset", NickName = "Eo", Description = "Extension line offset", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Fixed Extension", NickName = "Fe", Description = "Enable fixed length extension", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Fixed Extension Length", NickName = "Fl", Description = "Fixed extension length", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Suppress Extension 1", NickName = "S1", Description = "Suppress extension 1", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Suppress Extension 2", NickName = "S2", Description = "Suppress extension 2", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Baseline Spacing", NickName = "Bs", Description = "Baseline spacing", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Centermark Size", NickName = "Cs", Description = "Centermark size", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Centermark Type", NickName = "Ct", Description = $"Centermark type: \r\n{CenterMarkStyle.None:D}) No centermark display\r\n{CenterMarkStyle.Mark:D}) Mark only\r\n{CenterMarkStyle.MarkAndLines:D}) Mark and lines to radius", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_String { Name = "Decimal Separator", NickName = "S", Description = $"Decimal separator", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Output parameters, one for each input with the same names and order, minus the Optional
        /// flag. SolveInstance fills them with the same running-index pattern, so this array and
        /// the output block must stay in step.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
          new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings" }, ParamRelevance.Binding),
          new ParamDefinition(new Param_Boolean { Name = "View Oriented", NickName = "Vo", Description = "Text orientated to view" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Text Location", NickName = "Tl", Description = $"Text location: \r\n{TextLocation.AboveDimLine:D}) Text is above dimension line\r\n{TextLocation.InDimLine:D}) Text is centered in dimension line\r\n" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Text Rotation", NickName = "Tr", Description = $"Text rotation: \r\n{LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane\r\n{LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line\r\n{LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Radial View Oriented", NickName = "Ro", Description = "Radial text orientation horizontal to view" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Radial Text Location", NickName = "Rl", Description = $"Radial text location: \r\n{TextLocation.AboveDimLine:D}) Text is above dimension line\r\n{TextLocation.InDimLine:D}) Text is centered in dimension line\r\n" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Radial Text Rotation", NickName = "Rr", Description = $"Radial text rotation: \r\n{LeaderContentAngleStyle.Horizontal:D}) Text is horizontal in the annotation object's plane\r\n{LeaderContentAngleStyle.Aligned:D}) Text is aligned with last leader direction or dimension line\r\n{LeaderContentAngleStyle.Rotated:D}) Text is rotated using an explicit angle" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Dimension Line Extension", NickName = "De", Description = "Dimension line extension" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Extension Line Extension", NickName = "Ee", Description = "Extension line extension" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Extension Line Offset", NickName = "Eo", Description = "Extension line offset" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Fixed Extension", NickName = "Fe", Description = "Enable fixed length extension" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Fixed Extension Length", NickName = "Fl", Description = "Fixed extension length" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Suppress Extension 1", NickName = "S1", Description = "Suppress extension 1" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Suppress Extension 2", NickName = "S2", Description = "Suppress extension 2" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Baseline Spacing", NickName = "Bs", Description = "Baseline spacing" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Centermark Size", NickName = "Cs", Description = "Centermark size" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Integer { Name = "Centermark Type", NickName = "Ct", Description = $"Centermark type: \r\n{CenterMarkStyle.None:D}) No centermark display\r\n{CenterMarkStyle.Mark:D}) Mark only\r\n{CenterMarkStyle.MarkAndLines:D}) Mark and lines to radius" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_String { Name = "Decimal Separator", NickName = "S", Description = $"Decimal separator" }, ParamRelevance.Primary),
        };
        #endregion

        /// <summary>
        /// Places the component in the quarternary group and marks it obscure in the ribbon.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper identifies the component by this Guid in saved definitions, so changing it
        /// breaks existing files that use it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{28f6d54b-68cf-4044-a1ff-6949aae1921b}");
        /// <summary>
        /// Icon is built from an SVG resource looked up by this key.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("DimensionAttribute");

        /// <summary>
        /// Arguments are display name, nickname, description, category and subcategory.
        /// </summary>
        public Component_AnnotationStyleDimensions() : base("Annotation Dimension Settings", "AS-Dimension", "Annotation Style Dimension Settings", ModuleOptions.ComponentsCategory, "Annotations") { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads the settings and overrides, validates them, merges the overrides into a copy of
        /// the settings and writes the result and each field to the outputs. Any invalid enum value
        /// stops the solve with a warning, leaving the outputs unset.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            #region Input
            // Running position into the inputs array; each read advances it by one, so the reads
            // below must keep the array's order.
            int index = 0;
            // Only a failed read of the settings input aborts the solve. The settings may still
            // come back null, which the merge below handles by starting from empty attributes.
            if (!TryGetData<AnnotationDimensionSettings>(DA, inputs[index++].Param.Name, out var dimSettings)) return;

            // The override reads ignore their return values. The HasValue checks further down
            // treat an unread input as "leave this field alone".
            TryGetData<bool>(DA, inputs[index++].Param.Name, out var viewOriented);
            TryGetData<TextLocation>(DA, inputs[index++].Param.Name, out var textLocation);
            TryGetData<LeaderContentAngleStyle>(DA, inputs[index++].Param.Name, out var textAngleType);
            TryGetData<bool>(DA, inputs[index++].Param.Name, out var radialViewOriented);
            TryGetData<TextLocation>(DA, inputs[index++].Param.Name, out var radialTextLocation);
            TryGetData<LeaderContentAngleStyle>(DA, inputs[index++].Param.Name, out var radialTextAngleType);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var dimLineExtension);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var extLineExtension);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var extLineOffset);
            TryGetData<bool>(DA, inputs[index++].Param.Name, out var fixedExtension);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var fixedExtensionLength);
            TryGetData<bool>(DA, inputs[index++].Param.Name, out var suppressExtension1);
            TryGetData<bool>(DA, inputs[index++].Param.Name, out var suppressExtension2);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var baselineSpacing);
            TryGetData<double>(DA, inputs[index++].Param.Name, out var centermarkSize);
            TryGetData<CenterMarkStyle>(DA, inputs[index++].Param.Name, out var centermarkStyle);
            // Only the first character of this string is used as the separator.
            TryGetData<string>(DA, inputs[index++].Param.Name, out var decimalSeparator);

            // When no override has a value, the whole merge is skipped and the incoming settings,
            // null or not, go straight to the output block.
            if (AnyHasValue(viewOriented, textLocation, textAngleType, radialViewOriented, radialTextLocation, radialTextAngleType, dimLineExtension, extLineExtension, extLineOffset, fixedExtension, fixedExtensionLength, suppressExtension1, suppressExtension2, baselineSpacing, centermarkSize, radialTextLocation, radialTextAngleType, centermarkStyle, decimalSeparator))
            {
                // Declared ahead of the validation checks, which can leave without ever building
                // it.
                Attributes overrides;
                // HorizontalToScreen is a defined TextLocation member but is still refused here.
                // An integer that maps to no member at all fails Enum.IsDefined. Either way the
                // solve ends with a warning before anything is built.
                if (textLocation.HasValue && (!Enum.IsDefined(typeof(TextLocation), textLocation) || textLocation == TextLocation.HorizontalToScreen))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{textLocation}' is not a valid text location value");
                    return;
                }
                // Text rotation only has to be a defined LeaderContentAngleStyle member; no member
                // is excluded.
                if (textAngleType.HasValue && !Enum.IsDefined(typeof(LeaderContentAngleStyle), textAngleType))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{textAngleType}' is not a valid text rotation value");
                    return;
                }
                // Same rule as the plain text location, including the refusal of
                // HorizontalToScreen, applied to the radial text location.
                if (radialTextLocation.HasValue && (!Enum.IsDefined(typeof(TextLocation), radialTextLocation) || radialTextLocation == TextLocation.HorizontalToScreen))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{radialTextLocation}' is not a valid radial text location value");
                    return;
                }
                // Radial text rotation is checked the same way as the plain text rotation.
                if (radialTextAngleType.HasValue && !Enum.IsDefined(typeof(LeaderContentAngleStyle), radialTextAngleType))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{radialTextAngleType}' is not a valid radial text rotation value");
                    return;
                }
                // Centermark type must be a defined CenterMarkStyle member, for example one of the
                // three values listed in the input description.
                if (centermarkStyle.HasValue && !Enum.IsDefined(typeof(CenterMarkStyle), centermarkStyle))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{centermarkStyle}' is not a valid centermark type value");
                    return;
                }

                // Starting from the incoming settings' attributes means every field not overridden
                // below keeps its existing value. With no incoming settings it starts from a fresh
                // Attributes, so unset fields stay at that object's defaults.
                overrides = dimSettings?.ToAttributes() ?? new Attributes();
                // The boolean maps to an orientation: true gives InView and false gives InPlane.
                // The output block reverses this mapping.
                if (viewOriented.HasValue) overrides.TextOrientation = viewOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
                // Each assignment below runs only when its input has a value, so an unconnected
                // input never clears a field set by the incoming settings.
                if (textLocation.HasValue) overrides.TextLocation = textLocation;
                if (textAngleType.HasValue) overrides.TextAngleType = textAngleType;
                // Same true-to-InView, false-to-InPlane mapping for the radial text orientation.
                if (radialViewOriented.HasValue) overrides.RadialTextOrientation = radialViewOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
                if (dimLineExtension.HasValue) overrides.DimensionLineExtension = dimLineExtension;
                if (extLineExtension.HasValue) overrides.ExtensionLineExtension = extLineExtension;
                if (extLineOffset.HasValue) overrides.ExtensionLineOffset = extLineOffset;
                if (fixedExtension.HasValue) overrides.FixedExtension = fixedExtension;
                if (fixedExtensionLength.HasValue) overrides.FixedExtensionLength = fixedExtensionLength;
                if (suppressExtension1.HasValue) overrides.SuppressExtension1 = suppressExtension1;
                if (suppressExtension2.HasValue) overrides.SuppressExtension2 = suppressExtension2;
                if (baselineSpacing.HasValue) overrides.BaselineSpacing = baselineSpacing;
                if (centermarkSize.HasValue) overrides.CentermarkSize = centermarkSize;
                if (radialTextLocation.HasValue) overrides.RadialTextLocation = radialTextLocation;
                if (radialTextAngleType.HasValue) overrides.RadialTextAngleType = radialTextAngleType;
                if (centermarkStyle.HasValue) overrides.CentermarkStyle = centermarkStyle;
                // A null or empty string leaves the separator unchanged; otherwise only the first
                // character is kept, so ",." sets ','.
                if (!string.IsNullOrEmpty(decimalSeparator)) overrides.DecimalSeparator = decimalSeparator[0];

                // The "as" cast gives null if ToModelData returns another type, and in that case
                // the output block writes nothing.
                dimSettings = overrides.ToModelData() as AnnotationDimensionSettings;
            }
            #endregion

            #region Output
            // With null settings no output is set at all, including the plain field outputs.
            if (dimSettings != null)
            {
                // Restarts the running index for the outputs array, so each TrySetData lines up
                // with the output parameter at the same position.
                index = 0;
                // Each value is passed as a delegate that reads from the final dimSettings.
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings);
                // Turns the orientation back into a boolean: InView gives true, any other set
                // value gives false, and an unset orientation gives null rather than false.
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.TextOrientation.HasValue ? dimSettings.TextOrientation == TextOrientation.InView : default(bool?));
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.TextLocation);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.TextAngleType);
                // Same orientation-to-boolean conversion as for the text orientation, applied to
                // the radial orientation.
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.RadialTextOrientation.HasValue ? dimSettings.RadialTextOrientation == TextOrientation.InView : default(bool?));
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.RadialTextLocation);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.RadialTextAngleType);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.DimensionLineExtension);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.ExtensionLineExtension);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.ExtensionLineOffset);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.FixedExtension);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.FixedExtensionLength);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.SuppressExtension1);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.SuppressExtension2);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.BaselineSpacing);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.CentermarkSize);
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.CentermarkStyle);
                // Outputs the separator character stored in the settings, which after an override
                // is the first character of the input string.
                TrySetData(DA, outputs[index++].Param.Name, () => dimSettings.DecimalSeparator);
            }
            #endregion
        }
    }
}
