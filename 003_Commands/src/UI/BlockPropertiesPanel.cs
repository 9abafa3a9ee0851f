/*
 * Builds the block definition properties form and wraps it in an OK/Cancel command dialog whose
 * DataContext is the view model. Every control binds through BindDataContext, so the panel keeps
 * no state of its own and reads and writes only the view model. The update type drop-down stores
 * each enum member as its integer text key. The layer style and nested-link controls are enabled
 * only while the view model's IsLinked is true.
 */
using System.Collections.Generic;
using Commands.ViewModels;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.UI
{
  /// <summary>
  /// The Block Definition Properties panel: name, description, link and, for a block read from a
  /// file, whether it is embedded or linked; bound to a BlockPropertiesViewModel.
  /// </summary>
  class BlockPropertiesPanel : Panel
  {
    /// <summary>The panel in a command dialog (OK and Cancel) on the view model.</summary>
    /// <param name="modeless">The stand-in shows every dialog modally; kept for the callers.</param>
    public static CommandDialog CreateDialog(BlockPropertiesViewModel viewModel, bool modeless)
    {
      // The panel is created without a view model and reaches it through the dialog's DataContext,
      // which Eto passes down to child controls.
      return new CommandDialog
      {
        Title = Localization.LocalizeString("Block Definition Properties", 1590),
        Resizable = true,
        DataContext = viewModel,
        Content = new BlockPropertiesPanel(),
      };
    }

    /// <summary>
    /// Only these three update types are offered as choices in the block definition type drop-down.
    /// </summary>
    static readonly Dictionary<InstanceDefinitionUpdateType, string> g_update_names = new Dictionary<InstanceDefinitionUpdateType, string>
    {
      { InstanceDefinitionUpdateType.Static, Localization.LocalizeString("Embed", 1591) },
      { InstanceDefinitionUpdateType.LinkedAndEmbedded, Localization.LocalizeString("Embed and link", 1592) },
      { InstanceDefinitionUpdateType.Linked, Localization.LocalizeString("Link", 1593) },
    };

    public BlockPropertiesPanel()
    {
      var name = new TextBox();
      name.TextBinding.BindDataContext((BlockPropertiesViewModel m) => m.BlockName);
      var description = new TextArea { Size = new Eto.Drawing.Size(10, 60) };
      description.TextBinding.BindDataContext((BlockPropertiesViewModel m) => m.BlockDescription);
      var url_description = new TextBox();
      url_description.TextBinding.BindDataContext((BlockPropertiesViewModel m) => m.UrlDescription);
      var url = new TextBox();
      url.TextBinding.BindDataContext((BlockPropertiesViewModel m) => m.Url);

      var update = new DropDown();
      // Each entry shows the localized label and uses the enum's integer, written in invariant
      // culture, as its key, so the parse in the binding below reads it back the same way under
      // any UI culture.
      foreach (var item in g_update_names)
        update.Items.Add(item.Value, ((int)item.Key).ToString(System.Globalization.CultureInfo.InvariantCulture));
      // When nothing is selected the key is null and reads as Static; otherwise the key text is
      // parsed back to the enum. A view model value goes back to the drop-down as its integer
      // text, which matches a key added above.
      update.SelectedKeyBinding
        .Convert(key => key == null ? InstanceDefinitionUpdateType.Static : (InstanceDefinitionUpdateType)int.Parse(key, System.Globalization.CultureInfo.InvariantCulture),
          type => ((int)type).ToString(System.Globalization.CultureInfo.InvariantCulture))
        .BindDataContext((BlockPropertiesViewModel m) => m.UpdateType);

      var layer_style = new EnumDropDown<InstanceDefinitionLayerStyle>();
      layer_style.SelectedValueBinding.BindDataContext((BlockPropertiesViewModel m) => m.LayerStyle);
      // Layer style and skipping nested links only apply to linked definitions, so both controls
      // are enabled only while IsLinked is true.
      layer_style.BindDataContext(c => c.Enabled, (BlockPropertiesViewModel m) => m.IsLinked);
      var skip_nested = new CheckBox { Text = Localization.LocalizeString("Skip nested linked blocks", 1594) };
      skip_nested.CheckedBinding.BindDataContext((BlockPropertiesViewModel m) => m.SkipNestedLinkedDefinitions);
      skip_nested.BindDataContext(c => c.Enabled, (BlockPropertiesViewModel m) => m.IsLinked);

      // The empty label cell puts the check box in the control column, and the trailing null row
      // takes the spare height so the rows stay packed at the top.
      Content = new TableLayout
      {
        Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog),
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Dialog),
        Rows =
        {
          new TableRow(new Label { Text = Localization.LocalizeString("Name", 1285) }, name),
          new TableRow(new Label { Text = Localization.LocalizeString("Description", 621) }, description),
          new TableRow(new Label { Text = Localization.LocalizeString("URL description", 1595) }, url_description),
          new TableRow(new Label { Text = Localization.LocalizeString("URL", 619) }, url),
          new TableRow(new Label { Text = Localization.LocalizeString("Block definition type", 1596) }, update),
          new TableRow(new Label { Text = Localization.LocalizeString("Layer style", 1597) }, layer_style),
          new TableRow(null, skip_nested),
          null
        }
      };
    }
  }
}
