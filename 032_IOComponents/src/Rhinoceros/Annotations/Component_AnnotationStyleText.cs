/*
 * Builds or edits annotation text settings. An incoming settings value is turned into attributes,
 * each supplied input overrides its matching attribute, and the result is rebuilt and split back
 * out into one output per property. The input and output tables list the same properties in the
 * same order. SolveInstance reads and writes them by walking those tables with a running index, so
 * the order of TryGetData and TrySetData calls must match the table order.
 * VariableParameterMaintenance attaches named values to the integer parameters so options can be
 * picked by name. Enumerated inputs are checked before any attribute changes, and a bad value ends
 * the solve with a warning and no outputs.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.DocObjects;
using static Rhino.DocObjects.DimensionStyle;
using Grasshopper.Rhinoceros.Params;

namespace IOComponents.Rhinoceros.Annotations
{
	/// <summary>
	/// Grasshopper component whose parameters come from the two static tables below rather than
	/// from registration overrides; the base class builds them from Inputs and Outputs.
	/// </summary>
	public class Component_AnnotationStyleText : ZuiComponent
	{

		/// <summary>
		/// The order of this table is part of the contract with SolveInstance, which reads entry i
		/// by name. Text Settings comes first as the binding value, and every other entry is an
		/// override. SolveInstance treats an override with no value as leave that property
		/// unchanged.
		/// </summary>
		private static readonly ParamDefinition[] inputs =
		{
			new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true }, ParamRelevance.Binding),
			new ParamDefinition(new Param_ModelFont { Name = "Font", NickName = "F", Description = "Typography font", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Text Height", NickName = "Th", Description = "Text Height", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Text Gap", NickName = "Tg", Description = "Text Gap", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Mask", NickName = "M", Description = "Mask: \r\n0) None\r\n1) Background\r\n2) Solid Color\r\n", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Colour { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Mask Margins", NickName = "Mm", Description = "Mask Margins", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Mask Frame", NickName = "Mf", Description = $"Mask frame: \r\n{MaskFrame.Invisible:D}) None\r\n{MaskFrame.Rectangular:D}) Rectangular\r\n{MaskFrame.Capsule:D}) Capsule\r\n{MaskFrame.Circle:D}) Circle\r\n{MaskFrame.Square:D}) Square\r\n{MaskFrame.Diamond:D}) Diamond\r\n{MaskFrame.Triangle:D}) Triangle\r\n{MaskFrame.Hexagon:D}) Hexagon\r\n{MaskFrame.HexagonCapsule:D}) Hexagon Capsule\r\n{MaskFrame.RoundedRectangle:D}) Rounded Rectangle\r\n", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "View Oriented", NickName = "Vo", Description = "Text orientated to view", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "Draw Forward", NickName = "Df", Description = "Text reads forward when viewed from behind", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Horizontal Alignment", NickName = "Ha", Description = $"Horizontal text alignment: \r\n{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\nIf tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left.", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Vertical Alignment", NickName = "Va", Description = $"Vertical text alignment: \r\n{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed.)\r\n", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Fit Text", NickName = "Ft", Description = $"Fit text:", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "Use Kerning", NickName = "K", Description = "Use kerning to adjust the horizontal spacing between letters.", Optional = true }, ParamRelevance.Secondary),
			new ParamDefinition(new Param_Number { Name = "Line Space Scale", NickName = "Lss", Description = $"Line space scale.", Optional = true }, ParamRelevance.Secondary)
		};

		/// <summary>
		/// Mirrors the input table entry for entry, so output j in SolveInstance carries the
		/// property that input i sets. The Mask output uses the same 0 to 2 encoding as the Mask
		/// input.
		/// </summary>
		private static readonly ParamDefinition[] outputs =
		{
			new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text Settings" }, ParamRelevance.Binding),
			new ParamDefinition(new Param_ModelFont { Name = "Font", NickName = "F", Description = "Typography font" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Text Height", NickName = "Th", Description = "Text Height" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Text Gap", NickName = "Tg", Description = "Text Gap" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Mask", NickName = "M", Description = "Mask: \r\n0) None\r\n1) Background\r\n2) Solid Color\r\n" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Colour { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Number { Name = "Mask Margins", NickName = "Mm", Description = "Mask Margins" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Mask Frame", NickName = "Mf", Description = $"Mask frame: \r\n{MaskFrame.Invisible:D}) None\r\n{MaskFrame.Rectangular:D}) Rectangular\r\n{MaskFrame.Capsule:D}) Capsule\r\n{MaskFrame.Circle:D}) Circle\r\n{MaskFrame.Square:D}) Square\r\n{MaskFrame.Diamond:D}) Diamond\r\n{MaskFrame.Triangle:D}) Triangle\r\n{MaskFrame.Hexagon:D}) Hexagon\r\n{MaskFrame.HexagonCapsule:D}) Hexagon Capsule\r\n{MaskFrame.RoundedRectangle:D}) Rounded Rectangle\r\n" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "View Oriented", NickName = "Vo", Description = "Text orientated to view" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "Draw Forward", NickName = "Df", Description = "Text reads forward when viewed from behind" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Horizontal Alignment", NickName = "Ha", Description = $"Horizontal text alignment: \r\n{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)\r\n{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)\r\n{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)\r\n{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view\r\nIf tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left." }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Vertical Alignment", NickName = "Va", Description = $"Vertical text alignment: \r\n{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)\r\n{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)\r\n{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed.)\r\n" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer { Name = "Fit Text", NickName = "Ft", Description = $"Fit text:" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean { Name = "Use Kerning", NickName = "K", Description = "Use kerning to adjust the horizontal spacing between letters." }, ParamRelevance.Secondary),
			new ParamDefinition(new Param_Number { Name = "Line Space Scale", NickName = "Lss", Description = $"Line space scale." }, ParamRelevance.Secondary)
		};

		/// <summary>
		/// Places the component in the fourth toolbar group and marks it obscure.
		/// </summary>
		public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

		/// <summary>
		/// Grasshopper matches saved instances of the component by this GUID, so changing it would
		/// stop existing definitions from finding it.
		/// </summary>
		public override Guid ComponentGuid => new Guid("{67f33fe0-84aa-4c2d-869b-bcd9506d1174}");

		protected override Bitmap Icon => BitmapExtension.LoadSVG("TextAttribute");

		/// <summary>
		/// Registers the component under the components category and the Annotations subcategory.
		/// </summary>
		public Component_AnnotationStyleText() : base("Annotation Text Settings", "AS-Text", "Annotation Style Text Settings", ModuleOptions.ComponentsCategory, "Annotations")
		{
		}

		protected override ParamDefinition[] Inputs => inputs;

		protected override ParamDefinition[] Outputs => outputs;

		/// <summary>
		/// Each block clears named values before adding them, so repeated maintenance calls never
		/// stack duplicate entries.
		/// </summary>
		public override void VariableParameterMaintenance()
		{
			base.VariableParameterMaintenance();

			int index;

			// Lookups go by parameter name. A block is skipped when no input has that name or the
			// found input is not an integer parameter.
			if ((index = Params.IndexOfInputParam("Mask")) >= 0 && Params.Input[index] is Param_Integer maskSource)
			{
				maskSource.ClearNamedValues();
				// These values match the encoding in SolveInstance, where 0 turns the mask off and
				// 1 or 2 pick a mask colour source.
				maskSource.AddNamedValue("None", 0);
				maskSource.AddNamedValue("Background", 1);
				maskSource.AddNamedValue("Solid Colour", 2);
			}

			if ((index = Params.IndexOfInputParam("Mask Frame")) >= 0 && Params.Input[index] is Param_Integer maskFrame)
			{
				maskFrame.ClearNamedValues();
				// Frame values are written as literals 0 to 9 in the same order as the Description
				// list in the tables.
				maskFrame.AddNamedValue("None", 0);
				maskFrame.AddNamedValue("Rectangle", 1);
				maskFrame.AddNamedValue("Capsule", 2);
				maskFrame.AddNamedValue("Circle", 3);
				maskFrame.AddNamedValue("Square", 4);
				maskFrame.AddNamedValue("Diamond", 5);
				maskFrame.AddNamedValue("Triangle", 6);
				maskFrame.AddNamedValue("Hexagon", 7);
				maskFrame.AddNamedValue("Hexagon Capsule", 8);
				maskFrame.AddNamedValue("Rounded Rectangle", 9);
			}

			if ((index = Params.IndexOfInputParam("Horizontal Alignment")) >= 0 && Params.Input[index] is Param_Integer horizontalAlignmentParameter)
			{
				horizontalAlignmentParameter.ClearNamedValues();
				// Casting the enum members keeps each name tied to the integer the alignment enum
				// actually uses.
				horizontalAlignmentParameter.AddNamedValue("Left", (int)TextHorizontalAlignment.Left);
				horizontalAlignmentParameter.AddNamedValue("Center", (int)TextHorizontalAlignment.Center);
				horizontalAlignmentParameter.AddNamedValue("Right", (int)TextHorizontalAlignment.Right);
				horizontalAlignmentParameter.AddNamedValue("Auto", (int)TextHorizontalAlignment.Auto);
			}

			if ((index = Params.IndexOfInputParam("Vertical Alignment")) >= 0 && Params.Input[index] is Param_Integer verticalAlignmentParameter)
			{
				verticalAlignmentParameter.ClearNamedValues();
				verticalAlignmentParameter.AddNamedValue("Top", (int)TextVerticalAlignment.Top);
				verticalAlignmentParameter.AddNamedValue("Middle", (int)TextVerticalAlignment.Middle);
				verticalAlignmentParameter.AddNamedValue("Bottom", (int)TextVerticalAlignment.Bottom);
			}


			// Fit Text is the only parameter given named values on both sides. The loop visits
			// every GH_ParameterSide value and looks the parameter up by name on each.
			foreach (var side in (GH_ParameterSide[])Enum.GetValues(typeof(GH_ParameterSide)))
			{
				if (Params.GetParam("Fit Text", side) is Param_Integer fitTextParam)
				{
					fitTextParam.ClearNamedValues();
					// This overload takes the value first and adds a per-option description shown
					// alongside the name.
					fitTextParam.AddNamedValue(0, "Auto", "Display inside when space permits");
					fitTextParam.AddNamedValue(1, "Text Inside", "Force text inside extensions");
					fitTextParam.AddNamedValue(2, "Text Right", "Force text outside to the right of extensions");
					fitTextParam.AddNamedValue(3, "Text Left", "Force text outside to the left of extensions");
					fitTextParam.AddNamedValue(4, "Text Hint Right", "Move text outside to the right of extensions when it won't fit inside");
					fitTextParam.AddNamedValue(5, "Text Hint Left", "Move text outside to the left of extensions when it won't fit inside");
				}
			}
		}

		/// <summary>
		/// Reads the base settings and the optional overrides, validates the enumerated ones,
		/// applies the overrides to a copy of the attributes, rebuilds the settings and then fans
		/// them back out to the outputs.
		/// </summary>
		protected override void SolveInstance(IGH_DataAccess DA)
		{
			// i walks the input table in order, so each read below must stay at the same position
			// as its table entry.
			int i = 0;

			// When TryGetData reports failure for the settings input, the solve ends here with
			// nothing written. The code below still allows textSettings to be null and falls back
			// to empty attributes.
			if (!TryGetData(DA, inputs[i++].Param.Name, out AnnotationTextSettings textSettings)) return;
			TryGetData(DA, inputs[i++].Param.Name, out ModelFont font);
			TryGetData(DA, inputs[i++].Param.Name, out double? textHeight);
			TryGetData(DA, inputs[i++].Param.Name, out double? textGap);
			// Integer inputs are read straight into nullable enums and ints. Whether the number
			// names a real option is checked only after all reads.
			TryGetData(DA, inputs[i++].Param.Name, out int? maskSource);
			TryGetData(DA, inputs[i++].Param.Name, out Color? MaskColor);
			TryGetData(DA, inputs[i++].Param.Name, out double? MaskOffset);
			TryGetData(DA, inputs[i++].Param.Name, out MaskFrame? MaskFrame);
			TryGetData(DA, inputs[i++].Param.Name, out bool? viewOriented);
			TryGetData(DA, inputs[i++].Param.Name, out bool? drawForward);
			TryGetData(DA, inputs[i++].Param.Name, out TextHorizontalAlignment? horizontalAlignment);
			TryGetData(DA, inputs[i++].Param.Name, out TextVerticalAlignment? verticalAlignment);
			TryGetData(DA, inputs[i++].Param.Name, out TextFit? fitText);
			TryGetData(DA, inputs[i++].Param.Name, out bool? useKerning);
			TryGetData(DA, inputs[i++].Param.Name, out double? lineSpaceScale);

			// With no override present, this whole block is skipped and the incoming settings
			// reach the outputs untouched.
			if (AnyHasValue(font, textHeight, textGap, maskSource, MaskColor, MaskOffset, MaskFrame, viewOriented, drawForward, horizontalAlignment, verticalAlignment, fitText, useKerning, lineSpaceScale))
			{
				// All checks run before any attribute is set, so one invalid input leaves every
				// output unset instead of emitting partly applied settings. Enum.IsDefined rejects
				// integers with no named member; for example, a horizontal alignment of 99 stops
				// here.
				if (horizontalAlignment.HasValue && !Enum.IsDefined(typeof(TextHorizontalAlignment), horizontalAlignment))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{horizontalAlignment}' is not a valid horizontal text alignment value");
					return;
				}

				if (verticalAlignment.HasValue && !Enum.IsDefined(typeof(TextVerticalAlignment), verticalAlignment))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{verticalAlignment}' is not a valid vertical text alignment value");
					return;
				}

				if (fitText.HasValue && !Enum.IsDefined(typeof(TextFit), fitText))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{fitText}' is not a valid fit text value");
					return;
				}

				// Mask is a plain integer, so it gets a range check instead of Enum.IsDefined.
				// Values 0 to 3 pass, and the branch below turns the mask on only for 1 and 2.
				if (maskSource.HasValue && (maskSource.Value < 0 || maskSource.Value > 3))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{maskSource}' is not a valid mask colour source value");
					return;
				}

				if (MaskFrame.HasValue && !Enum.IsDefined(typeof(MaskFrame), MaskFrame))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{MaskFrame}' is not a valid mask frame value");
					return;
				}

				// Starting from the incoming settings means every property with no override keeps
				// the value it already had; with no incoming settings, unset properties stay
				// unset.
				AnnotationTextSettings.Attributes attributes = textSettings?.ToAttributes() ?? new AnnotationTextSettings.Attributes();

				// Font is a reference rather than a nullable, so presence is tested with a null
				// check.
				if (font != null)
					attributes.Font = font.Value;

				if (textHeight.HasValue)
					attributes.TextHeight = textHeight;

				if (textGap.HasValue)
					attributes.TextGap = textGap;

				if (maskSource.HasValue)
				{
					// The input is shifted down by one to form the mask type: Background (1)
					// becomes (MaskType)0 and Solid Colour (2) becomes (MaskType)1. Any other
					// accepted value turns the mask off and clears the source.
					if (maskSource.Value == 1 || maskSource.Value == 2)
					{
						attributes.DrawTextMask = true;
						attributes.MaskColorSource = (MaskType)((byte)maskSource.Value - 1);
					}
					else
					{ 
						attributes.DrawTextMask = false;
						attributes.MaskColorSource = null;
					}
				}

				if (MaskColor.HasValue)
					attributes.MaskColor = MaskColor;

				if (MaskFrame.HasValue)
					attributes.MaskFrame = MaskFrame;

				if (MaskOffset.HasValue)
					attributes.MaskOffset = MaskOffset;

				// The boolean picks between two orientations: true gives ViewOrient and false
				// gives InPlane.
				if (viewOriented.HasValue)
					attributes.TextOrientation = viewOriented.Value ? TextOrientation.ViewOrient : TextOrientation.InPlane;

				if (drawForward.HasValue)
					attributes.DrawForward = drawForward;

				if (horizontalAlignment.HasValue)
					attributes.TextHorizontalAlignment = horizontalAlignment;

				if (verticalAlignment.HasValue)
					attributes.TextVerticalAlignment = verticalAlignment;

				if (fitText.HasValue)
					attributes.FitText = fitText;

				if (useKerning.HasValue)
					attributes.UseKerning = useKerning;

				if (lineSpaceScale.HasValue)
					attributes.LineSpaceScale = lineSpaceScale;

				// The as cast yields null if ToModelData returns some other type, in which case
				// the check below writes no outputs.
				textSettings = attributes.ToModelData() as AnnotationTextSettings;
			}

			// A null textSettings here leaves every output empty.
			if (textSettings != null)
			{
				// j walks the output table in the same order that i walked the inputs.
				int j = 0;

				// Each value is handed over as a lambda. The first output passes the whole
				// settings object so it can feed another component's Text Settings input.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.Font);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.TextHeight);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.TextGap);
				// Reverses the mask encoding from the input side. An unset DrawTextMask gives
				// null. A false DrawTextMask gives 0. When true, a set MaskColorSource gives
				// source + 1, so (MaskType)1 gives 2; otherwise it gives 1.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.DrawTextMask.HasValue ? (int?)(textSettings.DrawTextMask.Value ? (textSettings.MaskColorSource.HasValue ? (byte)(textSettings.MaskColorSource.Value + 1) : 1) : 0) : default);
				// Mask colour, offset and frame pass through as stored, with no encoding between
				// input and output.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.MaskColor);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.MaskOffset);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.MaskFrame);
				// Reverses the View Oriented mapping. An unset orientation gives null; otherwise
				// the output is true only for ViewOrient, so any other orientation reads as false.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.TextOrientation.HasValue ? textSettings.TextOrientation == TextOrientation.ViewOrient : default(bool?));
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.DrawForward);
				// Alignments and fit come out as the enum values, which the integer outputs show
				// using the same numbering as the named values on the inputs.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.TextHorizontalAlignment);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.TextVerticalAlignment);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.FitText);
				// The two secondary properties close the list, matching their position at the end
				// of both tables.
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.UseKerning);
				TrySetData(DA, outputs[j++].Param.Name, () => textSettings.LineSpaceScale);
			}
		}
	}
}
