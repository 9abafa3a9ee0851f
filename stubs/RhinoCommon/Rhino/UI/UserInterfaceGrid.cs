// Stand-in for the host's viewport grid: controls laid out in rows of a fixed number of columns.
using System.Collections.Generic;

namespace Rhino.UI
{
  public class UserInterfaceGrid : UserInterfaceControl
  {
    readonly List<UserInterfaceControl> m_children = new List<UserInterfaceControl>();
    readonly HashSet<int> m_auto_width = new HashSet<int>();
    readonly Dictionary<int, (ControlHorizontalAlignment, ControlVerticalAlignment)> m_alignment = new Dictionary<int, (ControlHorizontalAlignment, ControlVerticalAlignment)>();
    readonly Dictionary<int, bool> m_separators = new Dictionary<int, bool>();

    public UserInterfaceGrid(int columnCount) { ColumnCount = System.Math.Max(1, columnCount); }
    public int ColumnCount { get; }
    public int ChildCount => m_children.Count;
    /// <summary>The rows the children fill, left to right.</summary>
    public int RowCount => (m_children.Count + ColumnCount - 1) / ColumnCount;
    public float RowSpacing { get; set; }
    public float Padding { get; private set; }
    /// <summary>True when a click on the grid's background is the grid's (false lets it through to the view).</summary>
    public bool BackgroundClaimsMouse { get; set; } = true;

    public void SetPadding(float padding) { Padding = padding; }
    public void SetColumnAutoWidth(int column) { m_auto_width.Add(column); }
    public bool IsColumnAutoWidth(int column) { return m_auto_width.Contains(column); }
    public void SetColumnContentAlignment(int column, ControlHorizontalAlignment horizontal, ControlVerticalAlignment vertical) { m_alignment[column] = (horizontal, vertical); }
    /// <summary>Draws a line below the row (across the padding too when extend).</summary>
    public void EnableRowSeparatorBelowRow(int row, bool extend) { m_separators[row] = extend; }
    public bool HasRowSeparatorBelowRow(int row) { return m_separators.ContainsKey(row); }

    /// <summary>Adds the control in the next cell.</summary>
    public void AddChild(UserInterfaceControl control)
    {
      if (control == null || m_children.Contains(control)) return;
      control.Parent?.m_children.Remove(control);
      control.Parent = this;
      m_children.Add(control);
    }
    public UserInterfaceLabel AddLabel(string text) { var label = new UserInterfaceLabel(text); AddChild(label); return label; }
    /// <summary>Adds a heading: a label across a whole row.</summary>
    public UserInterfaceLabel AddHeading(string text)
    {
      while (m_children.Count % ColumnCount != 0) AddChild(new UserInterfaceLabel());
      var label = new UserInterfaceLabel(text) { IsHeading = true };
      AddChild(label);
      while (m_children.Count % ColumnCount != 0) AddChild(new UserInterfaceLabel());
      return label;
    }
    public UserInterfaceControl Child(int index) { return index >= 0 && index < m_children.Count ? m_children[index] : null; }
    public void RemoveAllChildren()
    {
      foreach (var c in m_children) c.Parent = null;
      m_children.Clear();
    }
  }
}
