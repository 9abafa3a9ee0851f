/*
 * Builds the button row above the annotation styles list. Each click is forwarded to the
 * StylesViewModel taken from the DataContext. Delete, Match and Edit bind Enabled one-way to the
 * view model's Enable flags, while New, Import and Purge stay enabled. The Edit button is added
 * only on Windows, so other platforms get five buttons instead of six.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using static Rhino.UI.Localization;

namespace Commands.UI.AnnotationStyles
{
  class StylesButtonRow : TopRowButtonLayout
  {
    public StylesButtonRow()
    {
      ItemPadding = new Padding(0); // eto.forms stuffs padding in if 0 can not be stored as a single value
      var new_button = new ImageButton(ResourceIds.Svg_AnnotationStylesSvg, LocalizeString("New...", 1043));
      new_button.UseOverlayIcon = true;
      new_button.Click += (sender, args) => StylesViewModel?.CreateNewStyle();
      Items.Add(new_button);

      var delete_button = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, LocalizeString("Delete...", 1044));
      delete_button.BindDataContext(c => c.Enabled, (StylesViewModel m) => m.EnableDelete, DualBindingMode.OneWay);
      delete_button.Click += (sender, args) => StylesViewModel?.DeleteSelectedItems();
      Items.Add(delete_button);

      var match_button = new ImageButton(ResourceIds.AnnotationStylesMatchSvg, ResourceIds.AnnotationStylesMatchGraySvg, LocalizeString("Match...", 1045));
      match_button.BindDataContext(c => c.Enabled, (StylesViewModel m) => m.EnableMatch, DualBindingMode.OneWay);
      match_button.Click += (sender, args) => StylesViewModel?.SelectedItemsMatch();
      Items.Add(match_button);

      var imp_button = new ImageButton(ResourceIds.Svg_ImportAnnotationStylesSvg, LocalizeString("Import...", 1143));
      imp_button.Click += (sender, args) => StylesViewModel?.Import();
      Items.Add(imp_button);

      if (HostUtils.RunningOnWindows)
      {
        var edit_button = new ImageButton(ResourceIds.AnnotationStylesEditSvg, ResourceIds.AnnotationStylesEditGraySvg, LocalizeString("Edit...", 1144));
        edit_button.BindDataContext(c => c.Enabled, (StylesViewModel m) => m.EnableEdit, DualBindingMode.OneWay);
        edit_button.Click += (sender, args) => StylesViewModel?.EditSelectedStyle();
        Items.Add(edit_button);
      }

      var purge_button = new ImageButton(ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg, LocalizeString("Purge...", 1758));
      purge_button.Click += (sender, args) => StylesViewModel?.Purge();
      Items.Add(purge_button);
    }

    /// <summary>
    /// Read on each click rather than stored, so a DataContext set after construction is used; when
    /// it is not a StylesViewModel, the ?. calls do nothing.
    /// </summary>
    StylesViewModel StylesViewModel => DataContext as StylesViewModel;
  }
}
