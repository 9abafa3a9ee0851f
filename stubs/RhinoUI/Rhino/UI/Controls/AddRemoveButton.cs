// Stand-in for the host's add/remove button pair (the "+"/"-" buttons under a list).
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class AddRemoveButton : Panel
  {
    readonly Button m_add = new Button { Text = "+" };
    readonly Button m_remove = new Button { Text = "-" };

    /// <param name="style">The platform style name of the buttons.</param>
    public AddRemoveButton(string style)
    {
      Style = style;
      m_add.Click += (sender, e) => AddCommand?.Execute();
      m_remove.Click += (sender, e) => RemoveCommand?.Execute();
      Content = new StackLayout { Orientation = Orientation.Horizontal, Items = { m_add, m_remove } };
    }

    public bool AddEnabled { get => m_add.Enabled; set => m_add.Enabled = value; }
    public bool RemoveEnabled { get => m_remove.Enabled; set => m_remove.Enabled = value; }
    public Command AddCommand { get; set; }
    public Command RemoveCommand { get; set; }
  }
}
