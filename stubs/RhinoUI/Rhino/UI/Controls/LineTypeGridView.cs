// Stand-in for the host's grid of a document's linetypes ("Continuous" first, index -1), one row each (no pattern previews are drawn).
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class LineTypeGridView : GridView
  {
    public LineTypeGridView(RhinoDoc doc)
    {
      Columns.Add(new GridColumn { HeaderText = "Name", DataCell = new TextBoxCell { Binding = Binding.Property((LineTypeGridViewItem i) => i.Name) } });
      Columns.Add(new GridColumn { HeaderText = "Model units", DataCell = new CheckBoxCell { Binding = Binding.Property((LineTypeGridViewItem i) => (bool?)i.AlwaysModelDistances) } });
      LineTypeCollection = new FilterCollection<LineTypeGridViewItem>(new[] { DocObjects.Linetype.Continuous }.Concat(doc.Linetypes.OrderBy(l => l.Name)).Select(l => new LineTypeGridViewItem(l)));
      DataStore = LineTypeCollection;
    }

    public FilterCollection<LineTypeGridViewItem> LineTypeCollection { get; }
  }
}
