// Stand-in for the host's hatch pattern import dialog: lists the patterns read from a file with check boxes (all
// checked to start with).
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class HatchImportUi : Forms.CommandDialog
  {
    /// <summary>A pattern of the file and whether it is to be imported.</summary>
    public class ImportItem : ViewModel
    {
      bool m_checked = true;
      public HatchPattern HatchPattern { get; set; }
      public string Name => HatchPattern?.Name;
      public bool Checked { get => m_checked; set => SetProperty(value, ref m_checked); }
    }

    public HatchImportUi(IEnumerable<HatchPattern> hatchPatterns)
    {
      Title = Localization.LocalizeString("Import Hatch Patterns", 1814);
      foreach (var p in hatchPatterns ?? new HatchPattern[0])
        if (p != null) HatchCollection.Add(new ImportItem { HatchPattern = p });
      var grid = new GridView { DataStore = HatchCollection, Height = 300 };
      grid.Columns.Add(new GridColumn { DataCell = new CheckBoxCell { Binding = Binding.Property((ImportItem i) => (bool?)i.Checked).Convert(v => v, v => v ?? false) }, Editable = true });
      grid.Columns.Add(new GridColumn { DataCell = new TextBoxCell { Binding = Binding.Property((ImportItem i) => i.Name) }, HeaderText = Localization.LocalizeString("Name", 0) });
      Content = new StackLayout { Padding = new Padding(10), HorizontalContentAlignment = HorizontalAlignment.Stretch, Items = { new StackLayoutItem(grid, true) } };
    }

    public ObservableCollection<ImportItem> HatchCollection { get; } = new ObservableCollection<ImportItem>();
  }
}
