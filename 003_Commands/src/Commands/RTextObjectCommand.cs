/*
 * Sets up and finishes the TextObject command on top of a shared text-command base. Before
 * editing, saved settings are loaded, with fallbacks taken from the dimension style, into both the
 * text entity and the editing view model. When the result is produced, the chosen font and options
 * are applied to the entity and written back under the same setting keys. The text objects are
 * then added to the document using the resolved dimension style. The keys used by the two methods
 * must stay identical, or values will not carry over between runs.
 */
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.ViewModels;

namespace Commands.Commands
{
  public class RTextObjectCommand : RTextBaseCommand
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("TextObject"); }
    }

    protected override bool MakesGeometry => true;

    /// <summary>
    /// Sets up the TextEntity and the view model from the stored settings
    /// </summary>
    internal override void OnBeforeEdit(RhinoDoc doc, TextEntity entity, TextV9ViewModel model, DimensionStyle dimstyle)
    {
      var font = Settings.GetString("TextObjectFont", dimstyle.Font.FamilyPlusFaceName);
      var str = Settings.GetString("TextObjectString", "Rhino");
      // Bold and italic fall back to the dimension style font's own flags when nothing has been
      // stored yet.
      var bold = Settings.GetBool("TextObjectScriptedBold", dimstyle.Font.Bold);
      var italic = Settings.GetBool("TextObjectScriptedItalic", dimstyle.Font.Italic);

      entity.RichText = str;
      entity.SetFacename(true, font);
      entity.SetBold(bold);
      entity.SetItalic(italic);

      model.SelectedFontQuartetName = font;
      model.TextObjectScriptedBold = bold;
      model.TextObjectScriptedItalic = italic;
      model.TextHeight = Settings.GetDouble("TextObjectHeight", dimstyle.TextHeight);
      model.TextObjectType = Settings.GetInteger("TextObjectType", 0);
      model.TextObjectThickness = Settings.GetDouble("TextObjectThickness", 10.0);
      model.TextObjectGrouping = Settings.GetBool("TextObjectGrouping", false);
      // Glyph grouping defaults to whatever grouping value was just loaded.
      model.TextObjectGlyphGrouping = Settings.GetBool("TextObjectGlyphGrouping", model.TextObjectGrouping);
      model.TextObjectAllowSingleStroke = Settings.GetBool("TextObjectAllowSingleStroke", false);
      model.TextObjectMakeSmallCaps = Settings.GetBool("TextObjectMakeSmallCaps", false);
      model.TextObjectSmallCapsScale = Settings.GetDouble("TextObjectSmallCapsScale", 80.0);
      model.TextObjectAddSpacing = Settings.GetBool("TextObjectAddSpacing", false);
      model.TextObjectSpacing = Settings.GetDouble("TextObjectSpacing", 0.0);
      // This key has no TextObject prefix; ProduceResult writes the same key.
      model.TextObjectUseTextCenterToPosition = Settings.GetBool("UseTextCenterToPosition", false);
      model.HorizontalAlignment = Settings.GetEnumValue("TextObjectHorizontalAlignment", dimstyle.TextHorizontalAlignment);
      model.VerticalAlignment = Settings.GetEnumValue("TextObjectVerticalAlignment", dimstyle.TextVerticalAlignment);
      model.TextObjectUseKerning = Settings.GetBool("TextObjectUseKerning", dimstyle.UseKerning);
    }

    /// <summary>
    /// Applies the font settings to the TextEntity, saves the settings
    /// and adds the resulting text objects to the document
    /// </summary>
    internal override Result ProduceResult(RhinoDoc doc, ref Plane plane, TextEntity text, TextV9ViewModel model, RunMode mode)
    {
      // Interactive runs take the font name and the bold and italic flags from the dialog's
      // values. Other runs set only bold and italic from the model's font flags.
      if (mode == RunMode.Interactive)
      {
        text.SetFacename(true, model.SelectedFontQuartetName);
        text.SetBold(model.TextObjectScriptedBold);
        text.SetItalic(model.TextObjectScriptedItalic);
      }
      else
      {
        text.SetBold(model.FontIsBold);
        text.SetItalic(model.FontIsItalic);
      }
      // Read after the flags are applied, so the stored bold and italic reflect the entity rather
      // than the model.
      var firstCharFont = text.FirstCharFont;

      Settings.SetString("TextObjectFont", model.SelectedFontQuartetName);
      Settings.SetString("TextObjectString", text.PlainText);
      Settings.SetBool("TextObjectScriptedBold", firstCharFont.Bold);
      Settings.SetBool("TextObjectScriptedItalic", firstCharFont.Italic);
      Settings.SetDouble("TextObjectHeight", model.TextHeight);
      Settings.SetInteger("TextObjectType", model.TextObjectType);
      Settings.SetDouble("TextObjectThickness", model.TextObjectThickness);
      Settings.SetBool("TextObjectGrouping", model.TextObjectGrouping);
      Settings.SetBool("TextObjectGlyphGrouping", model.TextObjectGlyphGrouping);
      Settings.SetBool("TextObjectAllowSingleStroke", model.TextObjectAllowSingleStroke);
      Settings.SetBool("TextObjectMakeSmallCaps", model.TextObjectMakeSmallCaps);
      Settings.SetDouble("TextObjectSmallCapsScale", model.TextObjectSmallCapsScale);
      Settings.SetBool("TextObjectAddSpacing", model.TextObjectAddSpacing);
      Settings.SetDouble("TextObjectSpacing", model.TextObjectSpacing);
      Settings.SetBool("UseTextCenterToPosition", model.TextObjectUseTextCenterToPosition);
      Settings.SetBool("TextObjectUseKerning", model.TextObjectUseKerning);

      // A missing horizontal alignment is stored as the enum's default value, and a missing
      // vertical alignment is stored as Bottom.
      Settings.SetEnumValue("TextObjectHorizontalAlignment", model.HorizontalAlignment.GetValueOrDefault());
      Settings.SetEnumValue("TextObjectVerticalAlignment", model.VerticalAlignment.GetValueOrDefault(TextVerticalAlignment.Bottom));

      var dimStyle = text.GetDimensionStyle(model.ParentDimensionStyle);
      // Settings are already saved at this point, even though no objects are added.
      if (dimStyle == null)
        return Result.Nothing;

      int type = model.TextObjectType;
      // Types at or above GrayedViewport become Extrusion when the general extrusion setting is
      // on.
      if (type >= (int)TextV9ViewModel.TextObjectTypes.GrayedViewport && ApplicationSettings.GeneralSettings.UseExtrusions)
        type = (int)TextV9ViewModel.TextObjectTypes.Extrusion;

      var rc = AddTextObjectResultsToDoc(doc, type, model, text, dimStyle);

      doc.Views.Redraw();

      return rc;
    }
  }
}
