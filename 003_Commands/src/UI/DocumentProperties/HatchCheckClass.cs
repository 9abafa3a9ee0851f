/*
 * A check box bound to a HatchImport's Selected flag. When it is toggled, it copies its new state
 * to every selected row in that item's grid.
 */
using Rhino.FileIO;
using Rhino.UI;
using Eto.Drawing;
using Eto.Forms;
using System.Collections.ObjectModel;
using Rhino.Render;

namespace Commands.UI.DocumentProperties
{
  class HatchCheckClass : CheckBox
  {

    public HatchCheckClass()
    {
      this.BindDataContext(c => c.Checked ,(HatchImport m )=> m.Selected);
      CheckedChanged += (sender, args) =>
      {
        var checkbox = sender as CheckBox;
        if (checkbox == null) return;
        HatchImport hatchImport = checkbox.DataContext as HatchImport;
        if (hatchImport == null) return;

        var collection = hatchImport.Grid.DataStore as ObservableCollection<HatchImport>;
        if (collection == null) return;

        // SelectedRows gives row indexes, which are used directly as positions in the data store
        // collection. A null, indeterminate state copies nothing.
        foreach (var y in hatchImport.Grid.SelectedRows)
        {
          if (Checked.HasValue)
            collection[y].Selected = Checked.Value;
        }
      };
    }
  }
}
