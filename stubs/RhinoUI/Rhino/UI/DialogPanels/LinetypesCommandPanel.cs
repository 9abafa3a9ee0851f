// Stand-in for the host's Linetypes dock panel: the document's linetypes by name and pattern.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("5E4F8B3A-2C71-4D9E-A6B0-7F1C3E8D2A94")]
  public class LinetypesCommandPanel : Panel
  {
    public static Guid PanelId => typeof(LinetypesCommandPanel).GUID;

    public LinetypesCommandPanel(RhinoDoc doc)
    {
      var grid = new GridView { ShowHeader = true };
      grid.Columns.Add(new GridColumn { HeaderText = "Name", DataCell = new TextBoxCell { Binding = Binding.Delegate((DocObjects.Linetype l) => l.Name) } });
      grid.Columns.Add(new GridColumn { HeaderText = "Pattern", DataCell = new TextBoxCell { Binding = Binding.Delegate((DocObjects.Linetype l) => l.PatternString(false)) } });
      grid.DataStore = doc?.Linetypes.Where(l => !l.IsDeleted).ToList();
      Content = grid;
    }
  }
}
