// Stand-in for the host's print width picker: the usual widths in millimetres (0 the default, -1 no print) or a typed one.
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class PrintWidthDialog : Dialog<bool>
  {
    /// <summary>The listed widths in millimetres: the default (0), no print (-1), a hairline and the pen sizes.</summary>
    public static readonly double[] StandardWidths = { 0.0, -1.0, 0.0001, 0.1, 0.13, 0.18, 0.25, 0.35, 0.5, 0.7, 1.0, 1.4, 2.0 };

    readonly ListBox m_list = new ListBox();
    readonly NumericStepper m_custom = new NumericStepper { DecimalPlaces = 2, MinValue = 0 };

    public PrintWidthDialog(string title, string message, double width)
    {
      Title = string.IsNullOrEmpty(title) ? "Print Width" : title;
      foreach (var w in StandardWidths)
        m_list.Items.Add(Label(w));
      SelectedWidth = width;
      m_list.SelectedIndexChanged += (s, e) => { if (m_list.SelectedIndex >= 0) SelectedWidth = StandardWidths[m_list.SelectedIndex]; };
      m_custom.ValueChanged += (s, e) => SelectedWidth = m_custom.Value;
      var ok = new Button { Text = "OK" };
      ok.Click += (s, e) => Close(true);
      var cancel = new Button { Text = "Cancel" };
      cancel.Click += (s, e) => Close(false);
      DefaultButton = ok;
      AbortButton = cancel;
      Content = new StackLayout { Items = { new Eto.Forms.Label { Text = message ?? string.Empty }, m_list, m_custom, ok, cancel } };
    }

    /// <summary>The chosen width in millimetres: a listed one, or any other that is typed.</summary>
    public double SelectedWidth
    {
      get { return m_selected; }
      set
      {
        m_selected = value;
        int i = System.Array.IndexOf(StandardWidths, value);
        if (m_list.SelectedIndex != i) m_list.SelectedIndex = i;
        if (i < 0 && value >= 0 && m_custom.Value != value) m_custom.Value = value;
      }
    }
    double m_selected;

    static string Label(double width)
    {
      if (width == 0.0) return "Default";
      if (width < 0) return "No Print";
      if (width < 0.001) return "Hairline";
      return width.ToString("0.###") + " mm";
    }
  }
}
