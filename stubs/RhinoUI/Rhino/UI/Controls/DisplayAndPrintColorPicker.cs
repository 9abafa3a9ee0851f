// Stand-in for the host's display-and-print colour picker: the source and colour for display and for print, offered
// from the sources it is set to show.
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class DisplayAndPrintColorPicker : Panel
  {
    readonly DropDown m_display = new DropDown();
    readonly DropDown m_print = new DropDown();
    DisplayAndPrintColorSourceMode m_display_mode, m_print_mode;
    bool m_show_by_layer = true, m_show_by_object = true, m_show_viewport, m_show_none;

    public DisplayAndPrintColorPicker()
    {
      Content = new TableLayout { Spacing = new Size(4, 4), Rows = { new TableRow(m_display, m_print) } };
      FillSources();
    }

    public DisplayAndPrintColorPickerMode PickerMode { get; set; }
    public bool ShowByLayer { get => m_show_by_layer; set { m_show_by_layer = value; FillSources(); } }
    public bool ShowByObject { get => m_show_by_object; set { m_show_by_object = value; FillSources(); } }
    public bool ShowViewport { get => m_show_viewport; set { m_show_viewport = value; FillSources(); } }
    public bool ShowNone { get => m_show_none; set { m_show_none = value; FillSources(); } }
    /// <summary>The button that ties the print colour to the display colour (not drawn by the stand-in).</summary>
    public bool ShowLinkButton { get; set; }
    public bool ShowSideIcons { get; set; }
    public bool ShowColumnHeaders { get; set; }
    /// <summary>Marks the picker as holding a changed value.</summary>
    public bool IsModified { get; set; }
    public DisplayAndPrintColorSourceMode DisplaySourceMode { get => m_display_mode; set { m_display_mode = value; m_display.SelectedKey = value.ToString(); } }
    public DisplayAndPrintColorSourceMode PrintSourceMode { get => m_print_mode; set { m_print_mode = value; m_print.SelectedKey = value.ToString(); } }
    public Color DisplayColor { get; set; }
    public Color PrintColor { get; set; }

    /// <summary>The sources offered: those the picker is set to show, and a colour.</summary>
    public IEnumerable<DisplayAndPrintColorSourceMode> Sources
    {
      get
      {
        if (m_show_by_layer) yield return DisplayAndPrintColorSourceMode.ByLayer;
        if (m_show_by_object) yield return DisplayAndPrintColorSourceMode.ByObject;
        if (m_show_viewport) yield return DisplayAndPrintColorSourceMode.Viewport;
        if (m_show_none) yield return DisplayAndPrintColorSourceMode.None;
        yield return DisplayAndPrintColorSourceMode.Color;
      }
    }

    void FillSources()
    {
      foreach (var dropdown in new[] { m_display, m_print })
      {
        dropdown.Items.Clear();
        foreach (var source in Sources) dropdown.Items.Add(new ListItem { Text = source.ToString(), Key = source.ToString() });
      }
      m_display.SelectedKey = m_display_mode.ToString();
      m_print.SelectedKey = m_print_mode.ToString();
    }
  }
}
