// Stand-in for the host's hatch pattern export dialog: lists the document's patterns with check boxes (all
// checked to start with), the ones checked are written to the file.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class HatchExportUi : Forms.CommandDialog
  {
    /// <summary>A pattern of the file and whether it is to be exported.</summary>
    public class ExportItem : ViewModel
    {
      bool m_checked = true;
      public HatchPattern HatchPattern { get; set; }
      public string Name => HatchPattern?.Name;
      public bool Checked { get => m_checked; set => SetProperty(value, ref m_checked); }
    }

    public HatchExportUi(IEnumerable<HatchPattern> hatchPatterns)
    {
      Title = Localization.LocalizeString("Export Hatch Patterns", 0);
      foreach (var p in hatchPatterns ?? new HatchPattern[0])
        if (p != null) HatchCollection.Add(new ExportItem { HatchPattern = p });
      var grid = new GridView { DataStore = HatchCollection, Height = 300 };
      grid.Columns.Add(new GridColumn { DataCell = new CheckBoxCell { Binding = Binding.Property((ExportItem i) => (bool?)i.Checked).Convert(v => v, v => v ?? false) }, Editable = true });
      grid.Columns.Add(new GridColumn { DataCell = new TextBoxCell { Binding = Binding.Property((ExportItem i) => i.Name) }, HeaderText = Localization.LocalizeString("Name", 0) });
      Content = new StackLayout { Padding = new Padding(10), HorizontalContentAlignment = HorizontalAlignment.Stretch, Items = { new StackLayoutItem(grid, true) } };
    }

    public ObservableCollection<ExportItem> HatchCollection { get; } = new ObservableCollection<ExportItem>();
  }
}
