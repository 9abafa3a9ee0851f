/*
 * Builds annotation text settings by starting from an optional incoming settings value and
 * overriding any of its font, height, gap, mask, alignment, fit and wrapping fields from whichever
 * optional inputs carry data. It then outputs the merged settings along with each field on its
 * own. SolveInstance reads inputs in array order and merges them with null-coalescing. It then
 * derives the mask drawing flag and colour source from the frame and colour, and stops with an
 * error on undefined enum values before writing outputs in array order. The inputs and outputs
 * arrays must stay in step with the sequence of TryGetData and TrySetData calls, because each call
 * finds its parameter name by advancing an index.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using System;
using System.Drawing;
using static Grasshopper.Rhinoceros.GH_ModelData;
using static Rhino.DocObjects.DimensionStyle;

namespace IOComponents.ModelAttributes
{
  /// <summary>
  /// Grasshopper component that edits text-related fields of annotation style settings, passing
  /// unchanged fields through from the incoming settings.
  /// </summary>
  public class Component_AnnotationStyleText : ZuiComponent
  {
    /// <summary>
    /// Order here defines the read order in SolveInstance. The descriptions format each enum member
    /// with ":D", so the listed integers are the enum's own numeric values, which are what the
    /// integer inputs are read as.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Ts", Description = "Text Settings", Optional = true }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ModelFont { Name = "Font", NickName = "F", Description = "Typography font", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Text Height", NickName = "Th", Description = "Text Height", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Text Gap", NickName = "G", Description = "Text Gap", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Mask Frame", NickName = "Mf", Description = "Mask frame: \r\n" +
        $"{MaskFrame.NoFrame:D}) None\r\n" +
        $"{MaskFrame.RectFrame:D}) Rectangular\r\n" +
        $"{MaskFrame.CapsuleFrame:D}) Capsule\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour. If left empty, the background colour will be used.", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Mask Margins", NickName = "Mm", Description = "Mask Margins", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Horizontal Alignment", NickName = "Ha", Description = "Horizontal text alignment: \r\n" +
        $"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n" +
        $"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n" +
        $"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n" +
        $"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\n" +
        $"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left.", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Vertical Alignment", NickName = "Va", Description = "Vertical text alignment: \r\n" +
        $"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
        $"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n" +
        $"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed.)\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Fit Text", NickName = "Ft", Description = "Fit text: \r\n" +
        $"{TextFit.Auto:D}) Auto - Display inside when space permits\r\n" +
        $"{TextFit.TextInside:D}) Text Inside - Force text inside extensions\r\n" +
        $"{TextFit.TextRight:D}) Text Right - Force text outside to the right of extensions\r\n" +
        $"{TextFit.TextLeft:D}) Text Left - Force text outside to the left of extensions\r\n" +
        $"{TextFit.TextHintRight:D}) Text Hint Right - Move text outside to the right of extensions when it won't fit inside\r\n" +
        $"{TextFit.TextHintLeft:D}) Text Hint Left - Move text outside to the left of extensions when it won't fit inside\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Wrap Text", NickName = "Wt", Description = "Wrap Text", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Wrap Width", NickName = "Ww", Description = "The width of the wrapping rectangle", Optional = true }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Mirrors the inputs one for one and in the same order, but without the Optional flag, so each
    /// output reports the merged value of the matching field.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Ts", Description = "Text Settings" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ModelFont { Name = "Font", NickName = "F", Description = "Typography font" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Text Height", NickName = "Th", Description = "Text Height" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Text Gap", NickName = "G", Description = "Text Gap" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Mask Frame", NickName = "Mf", Description = "Mask frame: \r\n" +
        $"{MaskFrame.NoFrame:D}) None\r\n" +
        $"{MaskFrame.RectFrame:D}) Rectangular\r\n" +
        $"{MaskFrame.CapsuleFrame:D}) Capsule\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour. If left empty, the background colour will be used." }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Mask Margins", NickName = "Mm", Description = "Mask Margins" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Horizontal Alignment", NickName = "Ha", Description = "Horizontal text alignment: \r\n" +
        $"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n" +
        $"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n" +
        $"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n" +
        $"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\n" +
        $"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left." }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Vertical Alignment", NickName = "Va", Description = "Vertical text alignment: \r\n" +
        $"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n" +
        $"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n" +
        $"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed.)\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Fit Text", NickName = "Ft", Description = "Fit text: \r\n" +
        $"{TextFit.Auto:D}) Auto - Display inside when space permits\r\n" +
        $"{TextFit.TextInside:D}) Text Inside - Force text inside extensions\r\n" +
        $"{TextFit.TextRight:D}) Text Right - Force text outside to the right of extensions\r\n" +
        $"{TextFit.TextLeft:D}) Text Left - Force text outside to the left of extensions\r\n" +
        $"{TextFit.TextHintRight:D}) Text Hint Right - Move text outside to the right of extensions when it won't fit inside\r\n" +
        $"{TextFit.TextHintLeft:D}) Text Hint Left - Move text outside to the left of extensions when it won't fit inside\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Wrap Text", NickName = "Wt", Description = "Wrap Text" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Wrap Width", NickName = "Ww", Description = "The width of the wrapping rectangle" }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Places the component in the quarternary exposure section of its panel.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.quarternary;

    /// <summary>
    /// Fixed identifier that saved Grasshopper documents use to find this component; changing it
    /// detaches existing instances.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{67f33fe0-84aa-4c2d-869b-bcd9506d1174}");

    protected override Bitmap Icon => UIUtility.LoadSVG("TextAttribute");

    /// <summary>
    /// Registers the display name, nickname and description under the "Annotations" subcategory of
    /// the module's component category.
    /// </summary>
    public Component_AnnotationStyleText() : base("Annotation Text Settings", "AS-Text", "Annotation Style Text Settings", ModuleOptions.ComponentsCategory, "Annotations") { }

    /// <summary>
    /// Hands the static definitions to the base class.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Advanced after every read, so the N-th TryGetData call below takes the N-th input's name;
      // inserting an input means inserting a read at the same position.
      int inIndex = 0;
      // When the settings read reports failure, the method returns before any output is set; a
      // successful read with no value leaves source null and is handled below.
      if (!TryGetData(DA, inputs[inIndex++].Param.Name, out GH_AnnotationTextSettings.Attributes? source))
        return;
      TryGetData(DA, inputs[inIndex++].Param.Name, out GH_ModelFont? font);
      TryGetData(DA, inputs[inIndex++].Param.Name, out double? height);
      TryGetData(DA, inputs[inIndex++].Param.Name, out double? gap);
      // The integer input is read straight into a nullable MaskFrame; an integer with no matching
      // member is not rejected here but by the checks after merging.
      TryGetData(DA, inputs[inIndex++].Param.Name, out MaskFrame? maskFrame);
      // The colour input becomes MaskColor; when it is empty, the colour from the incoming
      // settings is kept.
      TryGetData(DA, inputs[inIndex++].Param.Name, out Color? background);
      TryGetData(DA, inputs[inIndex++].Param.Name, out double? maskOffset);
      TryGetData(DA, inputs[inIndex++].Param.Name, out TextHorizontalAlignment? horizontalAlignment);
      TryGetData(DA, inputs[inIndex++].Param.Name, out TextVerticalAlignment? verticalAlignment);
      TryGetData(DA, inputs[inIndex++].Param.Name, out TextFit? textFit);
      TryGetData(DA, inputs[inIndex++].Param.Name, out bool? isWrapped);
      TryGetData(DA, inputs[inIndex++].Param.Name, out double? wrappingWidth);

      // Without incoming settings, a fresh Attributes object supplies the starting values that any
      // unset inputs leave untouched.
      var att = source ?? new GH_AnnotationTextSettings.Attributes();

      // Each field is replaced only when its input produced a value. For example, Th = 2.5 with G
      // empty sets TextHeight to 2.5 and keeps the incoming TextGap.
      att.Font = font ?? att.Font;
      att.TextHeight = height ?? att.TextHeight;
      att.TextGap = gap ?? att.TextGap;
      att.MaskColor = background ?? att.MaskColor;
      att.MaskFrame = maskFrame ?? att.MaskFrame;
      att.MaskOffset = maskOffset ?? att.MaskOffset;
      att.TextHorizontalAlignment = horizontalAlignment ?? att.TextHorizontalAlignment;
      att.TextVerticalAlignment = verticalAlignment ?? att.TextVerticalAlignment;
      att.FitText = textFit ?? att.FitText;
      att.TextIsWrapped = isWrapped ?? att.TextIsWrapped;
      att.WrappingWidth = wrappingWidth ?? att.WrappingWidth;

      // A mask is drawn only for a rectangular or capsule frame; NoFrame, a null frame or an
      // undefined integer turns DrawTextMask off and leaves colour and colour source as they were.
      if (att.MaskFrame is MaskFrame.RectFrame or MaskFrame.CapsuleFrame)
      {
        att.DrawTextMask = true;
        // With no colour, or with Transparent given explicitly, the mask takes the background
        // colour. Any other colour is used as the mask colour itself.
        if (!att.MaskColor.HasValue)
        {
          att.MaskColorSource = MaskType.BackgroundColor;
          // Filling in Transparent means the Mc output shows Transparent rather than nothing for a
          // framed mask with no colour.
          att.MaskColor = Color.Transparent;
        }
        else if (att.MaskColor == Color.Transparent)
          att.MaskColorSource = MaskType.BackgroundColor;
        else
          att.MaskColorSource = MaskType.MaskColor;
      }
      else
      {
        // The mask colour and colour source are left unchanged, so they still appear on the
        // outputs.
        att.DrawTextMask = false;
      }

      // Validation runs after merging, so it catches undefined values whether they came from an
      // integer input or from the incoming settings; null values pass. For example, Ha = 7 with no
      // member of value 7 reports "'7' is not a valid horizontal text alignment value".
      if (att.TextHorizontalAlignment != null && !Enum.IsDefined(typeof(TextHorizontalAlignment), att.TextHorizontalAlignment))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)att.TextHorizontalAlignment.Value}' is not a valid horizontal text alignment value");
        // Returning here leaves every output without data for this solve, including the settings
        // output.
        return;
      }
      // Same check for the vertical alignment, which is also read from a plain integer input.
      if (att.TextVerticalAlignment != null && !Enum.IsDefined(typeof(TextVerticalAlignment), att.TextVerticalAlignment))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)att.TextVerticalAlignment.Value}' is not a valid vertical text alignment value");
        return;
      }
      // Same check for the fit mode, which is also read from a plain integer input.
      if (att.FitText != null && !Enum.IsDefined(typeof(TextFit), att.FitText))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)att.FitText.Value}' is not a valid fit text value");
        return;
      }
      // MaskColorSource is only assigned by the mask block for framed masks; otherwise it is
      // whatever the incoming settings held, which is why it is checked too.
      if (att.MaskColorSource != null && !Enum.IsDefined(typeof(MaskType), att.MaskColorSource))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)att.MaskColorSource!.Value}' is not a valid mask colour source value");
        return;
      }
      // Checked after the mask block. An undefined frame such as 5 first falls into the non-framed
      // branch, setting DrawTextMask false, and is then rejected here.
      if (att.MaskFrame != null && !Enum.IsDefined(typeof(MaskFrame), att.MaskFrame))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)att.MaskFrame!.Value}' is not a valid mask frame value");
        return;
      }

      // Same positional scheme as inIndex, so the N-th TrySetData call below writes to the N-th
      // output.
      int outIndex = 0;

      // The whole merged settings object, converted to its Grasshopper goo form; every value is
      // handed to TrySetData as a lambda.
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.ToGoo());
      // The remaining outputs expose each merged field separately, with the enum-typed fields
      // going to the integer outputs declared in the array.
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.Font);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.TextHeight);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.TextGap);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.MaskFrame);
      // Reports the resolved mask colour, including the Transparent value filled in for framed
      // masks without a colour.
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.MaskColor);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.MaskOffset);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.TextHorizontalAlignment);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.TextVerticalAlignment);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.FitText);
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.TextIsWrapped);
      // Last of the twelve outputs, matching the twelve reads above.
      TrySetData(DA, outputs[outIndex++].Param.Name, () => att.WrappingWidth);
    }
  }
}
