// Stand-in for the host's slider control: one or two values within a range; Value1 is clamped to it.
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class Slider : Drawable, INotifyPropertyChanged
  {
    public Slider() : this(null, false) { }
    public Slider(object owner) : this(owner, false) { }
    public Slider(object owner, bool reverse) { Owner = owner; Reverse = reverse; }
    public object Owner { get; }
    public bool Reverse { get; }
    public new event PropertyChangedEventHandler PropertyChanged;
    void Raise([CallerMemberName] string name = null) { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)); }

    double m_min = 0, m_max = 100;
    double? m_value1, m_value2;
    public double Minimum => m_min;
    public double Maximum => m_max;
    public double Min => m_min;
    public double Max => m_max;
    /// <summary>Values set from outside (typed or bound) may pass the range's ends.</summary>
    public bool AllowValuesToCrossMaxRangeWhenManuallyEntered { get; set; }
    public bool AllowValuesToCrossMinRangeWhenManuallyEntered { get; set; }
    /// <summary>The range widens to take a value set beyond it.</summary>
    public bool UpdateRange { get; set; }
    /// <summary>Draws the value under the thumb.</summary>
    public bool DrawNumberUnderPoint { get; set; }
    public void SetMinMax(double min, double max)
    {
      m_min = Math.Min(min, max); m_max = Math.Max(min, max);
      if (m_value1.HasValue) Value1 = m_value1;
      if (m_value2.HasValue) Value2 = m_value2;
    }
    double Clamp(double v)
    {
      if (AllowValuesToCrossMaxRangeWhenManuallyEntered || AllowValuesToCrossMinRangeWhenManuallyEntered)
        return Math.Max(AllowValuesToCrossMinRangeWhenManuallyEntered ? double.MinValue : m_min, Math.Min(AllowValuesToCrossMaxRangeWhenManuallyEntered ? double.MaxValue : m_max, v));
      if (AllowValuesToCrossRange)
        return Math.Max(AllowValuesToCrossMinRange ? double.MinValue : m_min, Math.Min(AllowValuesToCrossMaxRange ? double.MaxValue : m_max, v));
      return Math.Max(m_min, Math.Min(m_max, v));
    }
    /// <summary>Two thumbs (Value1 and Value2) rather than one.</summary>
    public bool MultipleValues { get; set; }
    /// <summary>With this on, the two flags below say which end a value may pass.</summary>
    public bool AllowValuesToCrossRange { get; set; }
    public bool AllowValuesToCrossMaxRange { get; set; }
    public bool AllowValuesToCrossMinRange { get; set; }
    public double? Value1
    {
      get { return m_value1; }
      set
      {
        // the thumb always stands somewhere: a binding with no data yet (null) leaves it in place
        if (!value.HasValue) return;
        if (UpdateRange && value.HasValue) { m_min = Math.Min(m_min, value.Value); m_max = Math.Max(m_max, value.Value); }
        var v = value.HasValue ? Clamp(value.Value) : (double?)null; if (v == m_value1) return; m_value1 = v; Raise();
      }
    }
    public double? Value2
    {
      get { return m_value2; }
      set { var v = value.HasValue ? Clamp(value.Value) : (double?)null; if (v == m_value2) return; m_value2 = v; Raise(); }
    }
    public int Decimals { get; set; } = 2;
    public double Increment { get; set; }
    public bool ShowSettings { get; set; } = true;
    public bool NewUIStyle { get; set; }
    public bool ShowText { get; set; } = true;
    /// <summary>Drawing options of the slider: end marks, the value text above the bar, the range labels.</summary>
    public bool DrawEndLines { get; set; }
    public bool DrawTextOnTop { get; set; }
    public bool DrawTextLabels { get; set; }
    public bool DisplayRange { get; set; } = true;
    public bool BallMarker { get; set; }
    public bool DrawBarColor { get; set; } = true;
    /// <summary>True to show more decimals as the range narrows.</summary>
    public bool DynamicDecimals { get; set; }
    /// <summary>Draws arrows at the bar's ends.</summary>
    public bool DrawArrows { get; set; }
    /// <summary>Sets the range anew (as SetMinMax).</summary>
    public void ResetMinMax(double min, double max) { SetMinMax(min, max); }
    /// <summary>Sets the range anew and the value within it.</summary>
    public void ResetMinMax(double min, double max, double value) { SetMinMax(min, max); Value1 = value; }
    /// <summary>Raised, and named in PropertyChanged, when a drag of the slider ends.</summary>
    public event EventHandler OnEndChanged;
    protected override void OnMouseUp(MouseEventArgs e) { base.OnMouseUp(e); OnEndChanged?.Invoke(this, EventArgs.Empty); Raise(nameof(OnEndChanged)); }
  }
}
