/*
 * Holds a projected tolerance zone as a trimmed height string plus an optional zone symbol,
 * renders them as a boxed string and fills them from plain text. Parsing first strips a recognized
 * zone symbol, then keeps the remaining text as the height only if it is numeric. Both properties
 * are written together, and only when at least one part was found.
 */
using System;
using System.Text;

namespace Commands.Commands.GeometricTolerance
{
  /// <summary>
  /// Similar to datum identifier frame, except basic strings will fill this
  /// </summary>
  class ProjectedToleranceZoneFrame : FrameBase
  {
    #region Members

    private string m_height;
    private GeometricTolerance.ZoneSymbol m_symbol;

    #endregion Members

    #region Properties

    /// <summary>
    /// Height value
    /// </summary>
    public string Height { get => m_height; set { var trimmed = value.Trim(); SetProperty(trimmed, ref m_height, "Height"); } }

    /// <summary>
    /// Zone symbol, if applicable
    /// </summary>
    public GeometricTolerance.ZoneSymbol Symbol { get => m_symbol; set { SetProperty(value, ref m_symbol, "Symbol"); } }

    /// <summary>
    /// True if both Height and Symbol are empty
    /// </summary>
    public override bool IsEmpty { get => string.IsNullOrEmpty(Height) && Symbol == GeometricTolerance.ZoneSymbol.None; }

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
        text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.OpeningBrace));
        text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ForthSpace));

        var value = BoxString(Height);
        if (string.IsNullOrEmpty(value) == false)
        {
          text.Append(value);
        }

        if (Symbol != GeometricTolerance.ZoneSymbol.None)
        {
          // A zone symbol takes the place of the trailing space that is used when there is no
          // symbol.
          value = BoxSymbol(Symbol);
          if (string.IsNullOrEmpty(value) == false)
          {
            text.Append(value);
          }
        }
        else
        {
          // Without a symbol this space pads the closing brace so it mirrors the opening space.
          text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ForthSpace));
        }

        text.Append(Convert.ToChar(GeometricTolerance.BoxingSymbol.ClosingBrace));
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

      var height = string.Empty;
      var symbol = GeometricTolerance.ZoneSymbol.None;

      var converted = GeometricTolerance.ZoneSymbolFromString(text);
      if (converted != GeometricTolerance.ZoneSymbol.None)
      {
        result = true;
        symbol = converted;
        // Strips the symbol character so that only the height text reaches the numeric check.
        text = RemoveSymbols(text, new[] { Convert.ToChar(converted) }, false);
      }

      // A non-numeric remainder is dropped rather than failing the parse; if a symbol was found,
      // the result stays true and Height becomes empty.
      if (string.IsNullOrEmpty(text) == false && IsNumeric(text))
      {
        result = true;
        height = text;
      }

      // On failure neither property is touched, so the frame keeps its previous values.
      if (result)
      {
        Height = height;
        Symbol = symbol;
      }

      return result;
    }

    #endregion Methods
  }
}
