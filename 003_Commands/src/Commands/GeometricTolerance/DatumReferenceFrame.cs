using System;
using System.Text;

namespace Commands.Commands.GeometricTolerance
{
  /// <summary>
  /// Consists of an optional R symbol followed by single Datum Reference Letter
  /// Leading zero is required for single-figure numerals
  /// Suffix is mandatory for multigage, to indicate the group number of gages
  /// </summary>
  class DatumReferenceFrame : FrameBase
  {
    #region Members

    /// <summary>
    /// Stored trimmed by the Reference setter, which throws on null because it calls Trim before
    /// SetProperty.
    /// </summary>
    private string m_reference;
    private GeometricTolerance.ConditionSymbol m_condition;

    #endregion Members

    #region Properties

    /// <summary>
    /// Reference value
    /// </summary>
    public string Reference { get => m_reference; set { var trimmed = value.Trim(); SetProperty(trimmed, ref m_reference, "Reference"); } }

    /// <summary>
    /// Condition symbol, if applicable
    /// </summary>
    public GeometricTolerance.ConditionSymbol Condition { get => m_condition; set { SetProperty(value, ref m_condition, "Condition"); } }

    /// <summary>
    /// True if both Reference and Condition are empty
    /// </summary>
    public override bool IsEmpty { get => string.IsNullOrEmpty(Reference) && Condition == GeometricTolerance.ConditionSymbol.None; }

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
        // The reference box comes first and the condition symbol box follows it.
        var value = BoxString(Reference);
        if (string.IsNullOrEmpty(value) == false)
        {
          text.Append(value);
        }

        if (Condition != GeometricTolerance.ConditionSymbol.None)
        {
          value = BoxSymbol(Condition);
          if (string.IsNullOrEmpty(value) == false)
          {
            text.Append(value);
          }
        }
      }

      return text.ToString();
    }

    /// <summary>
    /// Parses the given text to try and assign values
    /// </summary>
    public override bool TryParsePlainText(string text)
    {
      // Stays false unless a condition symbol or a reference is found, so unparseable text leaves
      // both values untouched.
      var result = false;
      if (string.IsNullOrEmpty(text))
      {
        return result;
      }

      var reference = string.Empty;
      var condition = GeometricTolerance.ConditionSymbol.None;

      // The symbol is taken out of the text first so that the remaining characters can become the
      // reference.
      var symbol = GeometricTolerance.ConditionSymbolFromString(text);
      if (symbol != GeometricTolerance.ConditionSymbol.None)
      {
        result = true;
        condition = symbol;
        text = RemoveSymbols(text, new[] { Convert.ToChar(symbol) }, false);
      }

      // Text containing a zone symbol is rejected as a reference, leaving it for the projected
      // tolerance zone frame.
      if (string.IsNullOrEmpty(text) == false && GeometricTolerance.HasZoneSymbol(text) == false)
      {
        result = true;
        reference = text;
      }

      // Both values are assigned together, so a successful parse also clears whichever part was
      // not found.
      if (result)
      {
        Condition = condition;
        Reference = reference;
      }

      return result;
    }

    #endregion Methods
  }
}
