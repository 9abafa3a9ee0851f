using System;
using System.Globalization;

namespace Commands.Commands.Calc.Calculators
{
  /// <summary>
  /// Arithmetic engine shared by the single-memory (standard) and reverse-Polish calculators. Each
  /// instance is one calculator's state.
  /// </summary>
  public abstract class CalculatorEngine
  {
    public string DisplayText { get; protected set; } = "0";

    // How results are rounded: -1 for up to 15 significant digits, 0 or more for at most that many
    // decimal places.
    protected int m_decimalPlaces = -1;

    // Sets the rounding precision and re-renders DisplayText from the engine's current value without
    // changing the value.
    public virtual void SetDecimalPlaces(int places)
    {
      // The stored value is kept; only its rendering changes, so raising the precision again
      // brings back the hidden digits.
      m_decimalPlaces = places;
      Redisplay();
    }

    // Redisplays the engine's current value at the current precision.
    protected abstract void Redisplay();

    /// <summary>Appends one digit to the entry being edited.</summary>
    public abstract void InputDigit(int digit);
    public abstract void InputDecimal();
    /// <summary>Runs the addition.</summary>
    public abstract void Add();
    /// <summary>Runs the subtraction.</summary>
    public abstract void Subtract();
    /// <summary>Runs the multiplication.</summary>
    public abstract void Multiply();
    /// <summary>Runs the division.</summary>
    public abstract void Divide();
    public abstract void Clear();
    public abstract bool TrySetValue(string text);

    protected static double ParseInvariant(string s)
    {
      double d;
      // A failed parse leaves d at 0, so unparsable text becomes 0 instead of throwing.
      double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out d);
      return d;
    }

    // Results round to at most m_decimalPlaces decimals (trailing zeros dropped); with no precision set
    // they keep up to 15 significant digits.
    protected virtual string Format(double d)
    {
      if (d == 0d)
        return "0";
      string text;
      if (m_decimalPlaces >= 0)
      {
        // For example, 3 places with 2.5 gives "2.5", and 0 places with 2.5 rounds to a whole
        // number.
        var pattern = m_decimalPlaces > 0 ? "0." + new string('#', m_decimalPlaces) : "0";
        text = d.ToString(pattern, CultureInfo.InvariantCulture);
      }
      else
      {
        // G15 keeps no more than the digits a double holds exactly, so 0.1 + 0.2 shows 0.3.
        text = d.ToString("G15", CultureInfo.InvariantCulture).Trim();
      }
      // The output is already invariant; this only ensures no comma ever reaches the display.
      return text.Replace(',', '.');
    }
  }
}
