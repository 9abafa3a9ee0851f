// Stand-in for the host's wrapping grid of equal-sized items.
using System.Collections.ObjectModel;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class ControlGridLayout : Panel
  {
    protected readonly StackLayout m_stack = new StackLayout { Orientation = Orientation.Horizontal };
    public ControlGridLayout()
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
    public Eto.Drawing.Size ItemSize { get; set; } = new Eto.Drawing.Size(32, 32);
    public Eto.Drawing.Padding ItemPadding { get; set; } = 2;
    /// <summary>Whether the items are centred in the row (they are laid out from the left here).</summary>
    public bool CenterAlign { get; set; } = true;
  }
}
