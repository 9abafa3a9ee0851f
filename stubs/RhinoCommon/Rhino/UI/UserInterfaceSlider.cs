// Stand-in for the host's viewport slider: a value within a range, shown next to a model point.
using Rhino.Geometry;

namespace Rhino.UI
{
  public class UserInterfaceSlider : UserInterfaceObject
  {
    double m_value;

    public UserInterfaceSlider() { Size = new System.Drawing.Size(150, 20); }

    public Interval Range { get; set; } = new Interval(0, 100);
    /// <summary>True to let the value pass the end of the range (the start stays a bound).</summary>
    public bool AllowValueAfterRangeEnd { get; set; }
    /// <summary>The value, kept within the range (past its end when that is allowed).</summary>
    public double Value
    {
      get { return m_value; }
      set
      {
        var v = System.Math.Max(Range.Min, value);
        if (!AllowValueAfterRangeEnd) v = System.Math.Min(Range.Max, v);
        if (v == m_value) return;
        m_value = v;
        ValueChanged?.Invoke(this, System.EventArgs.Empty);
      }
    }
    public event System.EventHandler ValueChanged;
    public int DecimalPlaces { get; set; } = 2;
    /// <summary>Whether the value is shown beside the slider.</summary>
    public bool DisplayValue { get; set; } = true;
    /// <summary>True for a slider lying left to right, false for one standing bottom to top.</summary>
    public bool HorizontalOrientation { get; set; } = true;
    /// <summary>The digits shown after the decimal point (the same setting as DecimalPlaces).</summary>
    public int DigitPrecision { get { return DecimalPlaces; } set { DecimalPlaces = value; } }
    public string ValueAsFormattedString() { return m_value.ToString("F" + DecimalPlaces, System.Globalization.CultureInfo.CurrentCulture); }
  }
}
