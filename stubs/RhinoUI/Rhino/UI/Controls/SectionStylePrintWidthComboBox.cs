// Stand-in for the host's print width box of section styles: the width in millimeters (or a text such as "Varies"),
// picked from the common widths.
using System;
using System.Globalization;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class SectionStylePrintWidthComboBox : ComboBox
  {
    static readonly double[] s_widths = { 0.0, 0.13, 0.18, 0.25, 0.35, 0.5, 0.7, 1.0, 1.4, 2.0 };
    bool m_setting;

    public SectionStylePrintWidthComboBox()
    {
      foreach (var w in s_widths) Items.Add(new ListItem { Text = Format(w), Key = Format(w) });
      SelectedIndexChanged += (s, e) =>
      {
        if (m_setting || SelectedIndex < 0 || SelectedIndex >= s_widths.Length) return;
        UserPickedPrintWidth?.Invoke(this, s_widths[SelectedIndex]);
      };
    }

    static string Format(double mm) => mm.ToString("0.00", CultureInfo.InvariantCulture) + " mm";

    /// <summary>Raised with the width in millimeters the user picked.</summary>
    public event EventHandler<double> UserPickedPrintWidth;
    /// <summary>The width is set by the style's custom linetype (the box shows that).</summary>
    public bool ShowSetByCustomLinetype { get; set; }
    public bool PlotWeightVaries { get; set; }
    public double PlotWeight
    {
      get => double.TryParse((Text ?? "").Replace(" mm", ""), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0;
      set { m_setting = true; Text = Format(value); SelectedIndex = Array.IndexOf(s_widths, value); m_setting = false; }
    }
    /// <summary>The text shown in place of the width (e.g. "Varies").</summary>
    public string PlotWidthText { get => Text; set { if (string.IsNullOrEmpty(value)) return; m_setting = true; Text = value; m_setting = false; } }
  }
}
