// Stand-in for the host's viewport radio button: checking one clears the others of its group (in the same grid,
// or among the document's controls placed on their own).
using System.Collections.Generic;
using System.Linq;

namespace Rhino.UI
{
  public class UserInterfaceRadioButton : UserInterfaceControl
  {
    bool m_checked;
    public UserInterfaceRadioButton(string text, int group) { Text = text; Group = group; }
    public string Text { get; set; }
    public int Group { get; }
    public bool Checked
    {
      get { return m_checked; }
      set
      {
        if (m_checked == value) return;
        m_checked = value;
        if (value)
          foreach (var other in Siblings().Where(b => b != this && b.Group == Group && b.Checked))
            other.Checked = false;
        OnCheckedChanged();
      }
    }
    IEnumerable<UserInterfaceRadioButton> Siblings()
    {
      if (Parent != null) return Enumerable.Range(0, Parent.ChildCount).Select(Parent.Child).OfType<UserInterfaceRadioButton>();
      return RhinoDoc.ActiveDoc?.ViewUserInterface.OfType<UserInterfaceRadioButton>().Where(b => b.Parent == null) ?? Enumerable.Empty<UserInterfaceRadioButton>();
    }
    protected virtual void OnCheckedChanged() { }
    protected override void OnMouseClick(MouseState args)
    {
      Checked = true;
      base.OnMouseClick(args);
    }
  }
}
