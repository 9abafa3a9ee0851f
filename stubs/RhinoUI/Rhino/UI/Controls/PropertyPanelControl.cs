// Stand-in for the host's property sheet: header rows and labelled control rows in a scrollable two-column table.
using Eto.Drawing;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class PropertyPanelControl : Panel
  {
    readonly TableLayout m_table = new TableLayout { Spacing = new Size(8, 4) };
    readonly Scrollable m_scrollable;

    public PropertyPanelControl() : this(false) { }

    /// <summary>A sheet shown on a document properties page (true) or in a panel.</summary>
    public PropertyPanelControl(bool isInDocumentProperty)
    {
      IsInDocumentProperty = isInDocumentProperty;
      m_scrollable = new Scrollable { Content = m_table, Border = BorderType.None };
      Content = m_scrollable;
    }

    public bool IsInDocumentProperty { get; }
    /// <summary>Lines between the rows (the stand-in draws none).</summary>
    public bool ShowGridLines { get; set; } = true;
    /// <summary>Whether a header row folds the rows under it (the stand-in keeps them shown).</summary>
    public bool Collapsible { get; set; }
    /// <summary>Whether labels too long for their column are clipped (the stand-in draws none).</summary>
    public bool TruncateLabels { get; set; }
    /// <summary>The least width of the control column.</summary>
    public int MinControlColumnWidth { get; set; }
    /// <summary>Whether all rows take the height of the tallest.</summary>
    public bool UniformRowHeight { get; set; }
    public bool AllowHorizontalScroll
    {
      get => m_scrollable.ExpandContentWidth == false;
      set => m_scrollable.ExpandContentWidth = !value;
    }

    /// <summary>A header row: the text across both columns.</summary>
    public void AddHeaderRow(string text)
    {
      var label = new Label { Text = text, Font = SystemFonts.Bold() };
      m_table.Rows.Add(new TableRow(new TableCell(label, true), new TableCell(null, true)));
    }

    /// <summary>A row of the label and its control; each indent level moves the label right.</summary>
    public void AddRow(string label, Control control, int indentLevel = 0)
    {
      var text = new Label { Text = label, VerticalAlignment = VerticalAlignment.Center };
      Control left = indentLevel > 0 ? new Panel { Padding = new Padding(12 * indentLevel, 0, 0, 0), Content = text } : text;
      m_table.Rows.Add(new TableRow(new TableCell(left, false), new TableCell(control, true)));
    }
  }
}
