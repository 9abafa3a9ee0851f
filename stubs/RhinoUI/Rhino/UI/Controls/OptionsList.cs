// Stand-in for the host's side-panel options list: titled sections, each holding a column of controls.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class OptionsList : Panel
  {
    readonly StackLayout m_stack;

    public OptionsList() : this(false, 0, false) { }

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
      m_stack.Items.Add(new LabelSeparator(title));
      SectionCount++;
    }

    /// <summary>Starts a section with a title line indented by the given level.</summary>
    public void AddSection(string title, int indentLevel)
    {
      m_stack.Items.Add(new StackLayoutItem(Indented(new LabelSeparator(title), indentLevel)));
      SectionCount++;
    }

    /// <summary>Adds a labelled control to the current section, indented by the given level.</summary>
    public void AddSectionItem(string label, Control control, int indentLevel = 1)
    {
      var row = new TableLayout { Spacing = new Eto.Drawing.Size(4, 0) };
      row.Rows.Add(new TableRow(new TableCell(new Label { Text = label }, true), new TableCell(control, true)));
      m_stack.Items.Add(new StackLayoutItem(Indented(row, indentLevel)));
    }

    /// <summary>Adds a row spanning the full width, with or without a line out to its end.</summary>
    public void AddItem(OptionsListFullRowItem item)
    {
      if (!item.DrawGridLine)
      {
        m_stack.Items.Add(new StackLayoutItem(item.Control));
        return;
      }
      var row = new TableLayout { Spacing = new Eto.Drawing.Size(4, 0) };
      row.Rows.Add(new TableRow(new TableCell(item.Control), new TableCell(new Divider(), true)));
      m_stack.Items.Add(new StackLayoutItem(row));
    }

    static Control Indented(Control control, int indentLevel)
    {
      return indentLevel > 0 ? new Panel { Padding = new Eto.Drawing.Padding(12 * indentLevel, 0, 0, 0), Content = control } : control;
    }

    /// <summary>Adds a control to the current section.</summary>
    public void AddSectionItem(Control control)
    {
      m_stack.Items.Add(IndentItems ? new StackLayoutItem(new Panel { Padding = new Eto.Drawing.Padding(12, 0, 0, 0), Content = control }) : new StackLayoutItem(control));
    }
  }
}
