// Stand-in for the host's side-panel options list: titled sections, each holding a column of controls.
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class OptionsList : Panel
  {
    readonly StackLayout m_stack;

    /// <param name="scrollable">True to put the list in a scroll box.</param>
    /// <param name="spacing">Space between items, in pixels.</param>
    /// <param name="indentItems">True to indent items below their section title.</param>
    public OptionsList(bool scrollable, int spacing, bool indentItems)
    {
      IndentItems = indentItems;
      m_stack = new StackLayout { Orientation = Orientation.Vertical, Spacing = spacing, HorizontalContentAlignment = HorizontalAlignment.Stretch };
      Content = scrollable ? (Control)new Scrollable { Content = m_stack, Border = BorderType.None } : m_stack;
    }

    public bool IndentItems { get; }
    public int SectionCount { get; private set; }

    /// <summary>Starts a section with a title line.</summary>
    public void AddSection(string title)
    {
      m_stack.Items.Add(new Rhino.UI.Controls.LabelSeparator(title));
      SectionCount++;
    }

    /// <summary>Adds a control to the current section.</summary>
    public void AddSectionItem(Control control)
    {
      m_stack.Items.Add(IndentItems ? new StackLayoutItem(new Panel { Padding = new Eto.Drawing.Padding(12, 0, 0, 0), Content = control }) : new StackLayoutItem(control));
    }
  }
}
