// Stand-in for the host's row of dialog buttons.
using System;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class RhinoButtonRow : Panel
  {
    readonly StackLayout m_stack = new StackLayout { Orientation = Orientation.Horizontal, Spacing = 4 };
    public RhinoButtonRow()
    {
      Content = m_stack;
      Items = new System.Collections.ObjectModel.ObservableCollection<Control>();
      Items.CollectionChanged += (s, e) =>
      {
        if (e.NewItems != null) foreach (Control c in e.NewItems) m_stack.Items.Add(c);
        if (e.OldItems != null) foreach (Control c in e.OldItems) { var item = System.Linq.Enumerable.FirstOrDefault(m_stack.Items, i => i.Control == c); if (item != null) m_stack.Items.Remove(item); }
      };
    }
    /// <summary>The controls of the row, in order.</summary>
    public System.Collections.ObjectModel.ObservableCollection<Control> Items { get; }
    public int Spacing { get { return m_stack.Spacing; } set { m_stack.Spacing = value; } }
    public Button AddButton(string text, EventHandler<EventArgs> click)
    {
      var b = new Button { Text = text };
      if (click != null) b.Click += click;
      m_stack.Items.Add(b);
      return b;
    }
    public Button AddButton(string text) { return AddButton(text, null); }
    public void AddButton(Button button) { m_stack.Items.Add(button); }
    public void AddControl(Control control) { m_stack.Items.Add(control); }
  }
}
