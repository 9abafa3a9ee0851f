// Stand-in for the host's number box whose arrows step by an order of magnitude of a base value.
using System;

namespace Rhino.UI.Controls
{
  public class NumericUpDownByOrderOfMagnitude : NumericUpDownWithUnitParsing
  {
    public NumericUpDownByOrderOfMagnitude() : base(false) { }
    public int MaximumDecimalPlaces { get; set; } = 10;
    /// <summary>Sets the step to the power of ten at or below the value.</summary>
    public void SetBaseValue(double value)
    {
      if (value <= 0 || double.IsNaN(value) || double.IsInfinity(value)) return;
      Increment = Math.Pow(10, Math.Floor(Math.Log10(value)));
    }
  }
}
