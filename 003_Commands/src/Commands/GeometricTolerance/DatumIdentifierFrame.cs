using System;
using System.Text;

namespace Commands.Commands.GeometricTolerance
{
  /// <summary>
  /// Consists of a letter or word in capitals, possibly followed by a number
  /// </summary>
  class DatumIdentifierFrame : FrameBase
  {
    #region Members

    /// <summary>
    /// Stored trimmed by the Symbol setter, which throws on null because it calls Trim before
    /// SetProperty.
    /// </summary>
    private string m_symbol;

    #endregion Members

    #region Properties

    /// <summary>
    /// Datum identifier symbol (a letter or word in capitals, possibly followed by a number
    /// </summary>
    public string Symbol { get => m_symbol; set { var trimmed = value.Trim(); SetProperty(trimmed, ref m_symbol, "Symbol"); } }

    /// <summary>
    /// True if Symbol is empty
    /// </summary>
    public override bool IsEmpty { get => string.IsNullOrEmpty(Symbol); }

    #endregion Properties

    #region Methods

    /// <summary>
    /// Returns a boxed representation of this
    /// </summary>
    public override string ToString()
    {
      var text = new StringBuilder();
      if (IsEmpty == false)
      {
        // The braces and spaces are added only when boxing yields text, so an empty box gives an
        // empty string.
        var value = BoxString(Symbol);
        if (string.IsNullOrEmpty(value) == false)
        {
          text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.OpeningBrace));
          text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ForthSpace));
          text.Append(value);
          text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ForthSpace));
          text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ClosingBrace));
        }
      }

      return text.ToString();
    }

    /// <summary>
    /// Parses the given text to try and assign values
    /// </summary>
    public override bool TryParsePlainText(string text)
    {
      var result = false;
      if (string.IsNullOrEmpty(text))
      {
        return result;
      }

      // Text containing any tolerance symbol belongs to another frame type, so it is rejected here
      // and Symbol is left unchanged.
      if (GeometricTolerance.HasCharacteristicSymbol(text) ||
        GeometricTolerance.HasDiameterSymbol(text) ||
        GeometricTolerance.HasConditionSymbol(text) ||
        GeometricTolerance.HasZoneSymbol(text))
      {
        return result;
      }

      // Any other non-empty text is accepted as it is, with no check for capitals or trailing
      // digits.
      result = true;
      Symbol = text;

      return result;
    }

    #endregion Methods
  }
}
