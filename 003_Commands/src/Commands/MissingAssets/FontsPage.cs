/*
 * Lists fonts used by the document in the missing-assets tree, with each row's Tag holding a font
 * quartet name. Usage and the bulk replace both scan two kinds of object: annotations, matched by
 * the quartet name of their first-character font, and text dots, whose FontFace string is turned
 * into a Font to get a comparable quartet name. Replace takes the names of the selected rows and
 * the public bulk replace takes every row, and both pass them to the private ReplaceBulk. That
 * method asks for one font through SelectFont and assigns it to every match under one undo record.
 * A font counts as existing when it is installed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.UI;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.ApplicationSettings;
using Command = Rhino.Commands.Command;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI.Controls;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;

namespace Commands.Commands.MissingAssets
{
  [System.Runtime.InteropServices.Guid("9CBFF36D-43D9-47F8-9919-6FE0DA715E99")]
  public class FontsPage : MissingAssetsPage
  {

    public override PageType Type => PageType.Fonts;

    public override string Title => Localization.LocalizeString("Fonts", 3300);

    protected override void DisplayDataInternal(bool onlyMissing)
    {
      TreeGridViewControl.DataStore = MissingAssetsUtilities.MissingFonts(RhinoDocument, onlyMissing, TreeGridViewControl, true);
    }

    /// <summary>
    /// Determines whether the item exists in the RhinoDocument
    /// </summary>
    public override bool ExistsInDocument(AssetListTreeGridItem item)
    {
      if (item == null)
        return false;
      // A row whose Tag is not a string counts as not existing.
      string face_name = item.Tag as string;
      if (face_name == null)
        return false;
      // The regular member of the quartet, neither bold nor italic, is looked up; a null result
      // counts as not installed.
      var font = Rhino.DocObjects.Font.FromQuartetProperties(face_name, false, false);
      return font?.IsInstalled ?? false;
    }

    /// <summary>
    /// Gets the Rhino objects that are using the selected assets.
    /// </summary>
    public override List<Tuple<string, string>> Usage
    {
      get
      {
        List<Tuple<string, string>> usage = new List<Tuple<string, string>>();

        var doc = RhinoDocument;
        if (doc == null)
          return usage;

        var selected_items = TreeGridViewControl.SelectedItems;
        // With no selection, an empty list is returned rather than null.
        if (selected_items == null || selected_items.Count() == 0)
          return usage;

        List<string> selectedFonts = new List<string>();

        selected_items.ToList().ForEach(item =>
          {
            // Rows without a string Tag are skipped, which can leave the name list empty.
            if (item is AssetListTreeGridItem asset_item)
            {
              // Store quartet name (face_name)
              if (asset_item.Tag is string font_face_name)
                selectedFonts.Add(font_face_name);
            }
          });

        if (selectedFonts.Count == 0)
          return usage;

        // Grab annotations with matching font face_name.
        var objects = doc.Objects.FindByFilter(MissingAssetsUtilities.AnnotationsFilter);

        foreach (var obj in objects)
        {
          if (obj is AnnotationObjectBase anno_object)
          {
            var geometry = anno_object.AnnotationGeometry;

            if (geometry != null)
            {
              Font font = geometry.FirstCharFont;

              if (font != null && selectedFonts.Contains(font.QuartetName))
              {
                string name = anno_object.Name;
                if (string.IsNullOrEmpty(name))
                  name = $"{Localization.LocalizeString("unnamed", 3301)}[ {anno_object.Id.ToString()}]";

                usage.Add(new Tuple<string, string>(name, anno_object.Id.ToString()));
              }
            }
          }
        }

        // Grab text dots with matching font face_name.
        objects = doc.Objects.FindByFilter(MissingAssetsUtilities.TextDotsFilter);

        foreach (RhinoObject item in objects)
        {
          var text_dot = item.Geometry as TextDot;

          if (text_dot != null)
          {
            var face_name = text_dot.FontFace;

            if (!string.IsNullOrWhiteSpace(face_name))
            {
              // A Font is built from the dot's face string only to read its QuartetName, so dots
              // and annotations are compared on the same key.
              var font = new Font(face_name);

              if (selectedFonts.Contains(font.QuartetName))
              {
                string name = item.Name;
                if (string.IsNullOrEmpty(name))
                  name = $"{Localization.LocalizeString("unnamed", 3301)}[ {item.Id.ToString()}]";

                usage.Add(new Tuple<string, string>(name, item.Id.ToString()));
              }
            }
          }
        }

        return usage;
      }
    }

    /// <summary>
    /// Replaces the selected fonts
    /// </summary>
    public override void Replace()
    {
      // Verify Rhino document.
      if (RhinoDocument == null)
        return;

      // Get all selected items and verify if there's anything in there.
      var selected_items = TreeGridViewControl.SelectedItems;
      // An empty selection returns before any font dialog is shown.
      if (selected_items.Count() <= 0)
        return;

      // Store the selected fonts.
      List<string> fonts = new List<string>();

      // Only rows with a string Tag contribute names; duplicates are kept, which does not change
      // the Contains checks later.
      foreach (AssetListTreeGridItem item in selected_items.Cast<AssetListTreeGridItem>())
      {
        if (item.Tag is string font_face_name)
          fonts.Add(font_face_name);
      }

      if (fonts.Count <= 0)
        return;

      // Perform the bulk replacement.
      int num_replaced, num_recovered;
      bool type_changed;
      // The counts from the replacement are discarded here; Replace reports nothing back.
      ReplaceBulk(out num_replaced, out num_recovered, out type_changed, fonts);
    }

    /// <summary>
    /// Bulk replaces the selected fonts by the given ones.
    /// </summary>
    private bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged, List<string> fonts)
    {
      // numRecovered and typeChanged stay at their defaults. numReplaced counts committed
      // annotations and text dots together.
      numReplaced = 0;
      typeChanged = false;
      numRecovered = 0;

      // Validate RhinoDoc.
      var doc = RhinoDocument;
      if (doc == null)
        return false;

      var font_to = SelectFont();

      // Cancelling the font dialog returns false before any undo record is opened or any object is
      // changed.
      if (font_to == null)
        return false;

      using (var undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Font change", 3302)))
      {
        var objects = doc.Objects.FindByFilter(MissingAssetsUtilities.AnnotationsFilter);

        // Replace all.
        foreach (var obj in objects)
        {
          if (obj is AnnotationObjectBase annotation_object)
          {
            var geometry = annotation_object.AnnotationGeometry;

            if (geometry != null)
            {
              Font font_from = geometry.FirstCharFont;

              if (font_from != null && fonts.Contains(font_from.QuartetName))
              {

                // The chosen font is set on the whole annotation, not just on its first character.
                geometry.Font = font_to;

                // RH-12524
                if (Rhino.Runtime.HostUtils.RunningOnOSX)
                {
                  var dimension = geometry as Rhino.Geometry.Dimension;
                  if (dimension != null)
                  {
                    var dimstyle = doc.DimStyles.FindId(dimension.DimensionStyleId);
                    dimstyle = dimension.GetDimensionStyle(dimstyle);
                    var detail_active = false;
                    // Because detail_active is fixed at false, this condition is always false and
                    // ModelUnits is always used.
                    var dist_unit = Guid.Empty == dimension.DetailMeasured && detail_active
                              ? doc.PageUnits
                              : doc.ModelUnits;
                    dimension.UpdateDimensionText(dimstyle, dist_unit);
                  }
                }

                // Only objects whose changes commit are counted.
                if (annotation_object.CommitChanges())
                  numReplaced++;
              }
            }
          }
        }

        // Grab text dots with matching font face_name.
        objects = doc.Objects.FindByFilter(MissingAssetsUtilities.TextDotsFilter);

        foreach (RhinoObject item in objects)
        {
          var text_dot = item.Geometry as TextDot;

          if (text_dot != null)
          {
            var face_name = text_dot.FontFace;

            if (!string.IsNullOrWhiteSpace(face_name))
            {
              var font = new Font(face_name);

              if (fonts.Contains(font.QuartetName))
              {
                // The dot takes the quartet name of the chosen font as its face string.
                text_dot.FontFace = font_to.QuartetName;

                if (item.CommitChanges())
                  numReplaced++;
              }
            }
          }
        }
      }

      // The redraw runs after the undo record closes, and also when nothing matched; the method
      // returns true even with zero replacements.
      doc.Views.Redraw();
      return true;
    }

    private Font SelectFont()
    {
      // The default Rhino font is both the starting selection and the fallback result.
      var font = Rhino.UI.Annotations.Functions.DefaultRhinoFont;

      if (Rhino.UI.ObjectProperties.HostUtilsRunningOn.Windows)
      {
        var fontsDlg = new FontDialog
        {
          Font = Rhino.UI.Annotations.Functions.FontToEto(font, Eto.Drawing.FontDecoration.None)
        };

        // On Windows, the font is updated each time the dialog's selection changes. If a family
        // and typeface pair does not map to a Rhino font, the default font is used.
        fontsDlg.FontChanged += (s, e) =>
        {
          font = Rhino.UI.Annotations.Functions.RhinoFont(fontsDlg.Font.FamilyName, fontsDlg.Font.Typeface.Name) ?? Rhino.UI.Annotations.Functions.DefaultRhinoFont;
        };

        // Cancelling returns null even if the selection changed, which discards the value tracked
        // by FontChanged.
        if (DialogResult.Ok != fontsDlg.ShowDialog(RhinoEtoApp.MainWindow))
          return null;
      }
      else
      {
        var fontsDlg = new FontDialogMac
        {
          Font = font
        };

        // The macOS dialog returns its font only when confirmed; cancelling returns null.
        if (!fontsDlg.ShowModal(RhinoEtoApp.MainWindow))
          return null;

        font = fontsDlg.Font;
      }

      return font;
    }

    /// <summary>
    /// Bulk replaces the selected fonts.
    /// </summary>
    public override bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged)
    {
      // These outputs stay at their defaults unless the private ReplaceBulk runs.
      numReplaced = 0;
      typeChanged = false;
      numRecovered = 0;

      // Store the selected data.
      List<string> fonts = new List<string>();

      // Extract the assets selected.
      var tree_items = TreeGridViewControl?.DataStore as TreeGridItemCollection;

      // Every row in the DataStore contributes, not only selected rows; rows with an empty or
      // non-string Tag are skipped.
      foreach (ITreeGridItem tree_item in tree_items)
      {
        if (tree_item is AssetListTreeGridItem item)
        {
          var face_name = item.Tag as string;
          if (!string.IsNullOrEmpty(face_name))
            fonts.Add(face_name);
        }
      }

      // When no names were found, false is returned without showing the font dialog.
      if (fonts == null || fonts.Count <= 0)
        return false;

      return ReplaceBulk(out numReplaced, out numRecovered, out typeChanged, fonts);
    }

    /// <summary>
    /// Updates the tooltip over the controls
    /// </summary>
    public override void TipText(MissingImagesDlg.TipControls tipControl, out string normalOne, out string normalMany)
    {
      // Remove, Gather, SearchOnline and EditContent leave both strings empty; only Replace sets
      // normalMany.
      normalOne = "";
      normalMany = "";

      switch (tipControl)
      {
        case MissingImagesDlg.TipControls.Remove:
          break;

        case MissingImagesDlg.TipControls.Replace:
          {
            normalOne = Localization.LocalizeString("Browse for a file to replace the selected font", 3303);
            normalMany = Localization.LocalizeString("Browse for files to replace the selected fonts", 3304);
          }
          break;

        case MissingImagesDlg.TipControls.Gather:
          break;

        case MissingImagesDlg.TipControls.SearchOnline:
          break;

        case MissingImagesDlg.TipControls.EditContent:
          break;

        case MissingImagesDlg.TipControls.ReplaceBulk:
          {
            normalOne = Localization.LocalizeString("Browse for a folder to automatically attempt bulk replacement of all the fonts", 3306);
          }
          break;

        case MissingImagesDlg.TipControls.CopyAll:
          {
            normalOne = Localization.LocalizeString("Copy all the font names to the clipboard", 3307);
          }
          break;

        case MissingImagesDlg.TipControls.SaveAs:
          {
            normalOne = Localization.LocalizeString("Save all the font names to a text file", 3308);
          }
          break;
      }
    }
  }
}
