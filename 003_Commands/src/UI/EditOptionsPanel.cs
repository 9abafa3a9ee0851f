using Commands.ViewModels;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI
{
  /// <summary>
  /// The Advanced options page: a search box over the list of settings (path and value), whose
  /// values are edited in place; bound to an EditOptionsViewModel.
  /// </summary>
  class EditOptionsPanel : Panel
  {
    public EditOptionsPanel()
    {
      var search = new SearchBox { PlaceholderText = Localization.LocalizeString("Search", 2508) };
      search.TextBinding.BindDataContext((EditOptionsViewModel m) => m.SearchText);

      Grid = new GridView
      {
        Columns =
        {
          new GridColumn
          {
            HeaderText = Localization.LocalizeString("Name", 168),
            DataCell = new TextBoxCell { Binding = Binding.Property((EditOptionsViewModel.SettingValue m) => m.Key) },
            Editable = false,
            AutoSize = true,
          },
          new GridColumn
          {
            HeaderText = Localization.LocalizeString("Value", 169),
            DataCell = new TextBoxCell { Binding = Binding.Property((EditOptionsViewModel.SettingValue m) => m.Value) },
            Editable = true,
            AutoSize = true,
          },
        }
      };
      Grid.BindDataContext(c => c.DataStore, (EditOptionsViewModel m) => m.Settings);

      Content = new TableLayout
      {
        Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Default),
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Default),
        Rows = { search, new TableRow(Grid) { ScaleHeight = true } }
      };
    }

    public GridView Grid { get; }

    /// <summary>
    /// An editor for setting values of some types, made for a cell; its data context is the
    /// setting (EditOptionsViewModel.SettingValue).
    /// </summary>
    public abstract class SettingCellType
    {
      public abstract bool CanDisplay(System.Type type);
      public abstract Control OnCreate(CellEventArgs args);
    }

    /// <summary>A yes/no setting as a check box.</summary>
    class BoolCellType : SettingCellType
    {
      public override bool CanDisplay(System.Type type) => type == typeof(bool);

      public override Control OnCreate(CellEventArgs args)
      {
        var box = new CheckBox();
        box.CheckedBinding.BindDataContext(Binding.Property((EditOptionsViewModel.SettingValue m) => m.Value)
          .Convert(v => (bool?)(bool.TryParse(v, out var b) && b), c => (c == true).ToString()));
        return box;
      }
    }

    /// <summary>The editors of the setting types that are not edited as plain text.</summary>
    public static SettingCellType[] CreateTypes() => new SettingCellType[] { new BoolCellType() };
  }
}
