// Stand-in for the host's row of panel buttons: a horizontal stack of its items.
using System.Collections.ObjectModel;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class TopRowButtonLayout : Panel
  {
    readonly StackLayout m_stack = new StackLayout { Orientation = Orientation.Horizontal, Spacing = 2 };
    public TopRowButtonLayout()
    {
      Items = new ObservableCollection<Control>();
      Items.CollectionChanged += (s, e) =>
      {
        m_stack.Items.Clear();
        foreach (var c in Items) m_stack.Items.Add(c);
      };
      Content = m_stack;
    }
    public ObservableCollection<Control> Items { get; }
    public Eto.Drawing.Padding ItemPadding { get; set; } = 2;
    public bool CenterAlign { get; set; } = true;
  }
}
