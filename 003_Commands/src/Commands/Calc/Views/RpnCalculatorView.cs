/*
 * The RPN calculator panel: an RpnCalculator engine, the on-screen keys that drive it, and its
 * keyboard and right-click mappings. The base view reaches the engine through Engine and lays out
 * the arrays from BuildRows, whose count RowCount reports. Each key wraps one engine operation in
 * Do, except Clx, which calls the view's own Clear. The constructor subscribes to the engine's
 * FixApplied before SetupView runs, so a manual Fix can switch off the command's
 * UseDocumentPrecision setting.
 */
using Commands.Commands.Calc.Calculators;
using Commands.Commands.Calc.Commands;
using Eto;
using Eto.Forms;
using Rhino;
using Rhino.UI;

namespace Commands.Commands.Calc.Views
{
  // The RPN calculator — its engine is the RpnCalculator, so the stack buttons are ordinary keys.
  internal class RpnCalculatorView : CalculatorView
  {
    /// <summary>
    /// Field initializers run before the constructor body, so the engine already exists when
    /// SetupView builds the keys whose lambdas capture it.
    /// </summary>
    readonly RpnCalculator m_engine = new RpnCalculator();

    public RpnCalculatorView()
    {
      // Hooked up before SetupView so that every Fix from this engine reaches OnFixApplied.
      m_engine.FixApplied += OnFixApplied;
      SetupView();
    }

    protected override CalculatorEngine Engine
    {
      get { return m_engine; }
    }

    protected override int RowCount
    {
      // Must equal the number of arrays BuildRows returns: eight, from the Enter / x⇄y / R↓ row
      // down to the ± 0 . + row.
      get { return 8; }
    }

    protected override Control[][] BuildRows()
    {
      // Keys are listed row by row, left to right; the four digit rows each end in an operator
      // key, and the "." key is the only key without a tooltip.
      return new[]
      {
       new[]{ CalcViewHelpers.Key(Localization.LocalizeString("Enter", 0x1052), Localization.LocalizeString("Enter", 0x1053), () => Do(m_engine.Enter)),
              CalcViewHelpers.Key("x⇄y", Localization.LocalizeString("Swap X and Y", 0x1032), () => Do(m_engine.Swap)),
              CalcViewHelpers.Key("R↓", Localization.LocalizeString("Roll stack down", 0x1033), () => Do(m_engine.RollDown)) },
       new[]{ CalcViewHelpers.Key(Localization.LocalizeString("Sto", 0x104E), Localization.LocalizeString("Store to memory", 0x104F), () => Do(m_engine.Store)),
              CalcViewHelpers.Key(Localization.LocalizeString("Rcl", 0x1050), Localization.LocalizeString("Recall from memory", 0x1051), () => Do(m_engine.Recall)),
              CalcViewHelpers.Key(Localization.LocalizeString("Clx", 0x1056), Localization.LocalizeString("Clear", 0x1057), Clear) },
       new[]{ CalcViewHelpers.Key("yˣ", Localization.LocalizeString("Exponent", 0x104D), () => Do(m_engine.Exponent)),
              CalcViewHelpers.Key("%", Localization.LocalizeString("Percent", 0x105C), () => Do(m_engine.Percent)),
              CalcViewHelpers.Key(Localization.LocalizeString("Fix", 0x1054), Localization.LocalizeString("Fix", 0x1055), () => Do(m_engine.Fix)) },
       new[]{ CalcViewHelpers.Key("√", Localization.LocalizeString("Square root", 0x105D), () => Do(m_engine.SquareRoot)),
              CalcViewHelpers.Key("x⁻¹", Localization.LocalizeString("Reciprocal", 0x1076), () => Do(m_engine.Reciprocal)),
              CalcViewHelpers.Key("←", Localization.LocalizeString("Backspace", 0x1077), () => Do(m_engine.Delete)) },
       new[]{ Digit(7), Digit(8), Digit(9),
              CalcViewHelpers.Key("÷", Localization.LocalizeString("Divide", 0x1058), () => Do(m_engine.Divide)) },
       new[]{ Digit(4), Digit(5), Digit(6),
              CalcViewHelpers.Key("x", Localization.LocalizeString("Multiply", 0x1059), () => Do(m_engine.Multiply)) },
       new[]{ Digit(1), Digit(2), Digit(3),
              CalcViewHelpers.Key("-", Localization.LocalizeString("Subtract", 0x105A), () => Do(m_engine.Subtract)) },
       new[]{ CalcViewHelpers.Key("±", Localization.LocalizeString("Change sign", 0x104C), () => Do(m_engine.ChangeSign)),
              Digit(0),
              CalcViewHelpers.Key(".", () => Do(m_engine.InputDecimal)),
              CalcViewHelpers.Key("+", Localization.LocalizeString("Add", 0x105B), () => Do(m_engine.Add)) }
      };
    }

    protected override ContextMenu BuildDisplayMenu()
    {
      // Paste sits beside the shared copy command in the display's right-click menu.
      var paste = new Command { MenuText = Localization.LocalizeString("Paste", 0x1078) };
      paste.Executed += (s, e) => Paste();
      return new ContextMenu(CopyCommand(), paste);
    }

    protected override bool OnSpecialKey(Keys key)
    {
      // Backspace and Delete both run the engine's Delete, so either key removes input the same
      // way, and Enter runs the engine's Enter like the on-screen key; any other key returns false
      // and is not handled here.
      switch (key)
      {
        case Keys.Backspace:
        case Keys.Delete:
          return Handled(m_engine.Delete);
        case Keys.Enter:
          return Handled(m_engine.Enter);
        default:
          return false;
      }
    }

    // A manual Fix that departs from the document precision unchecks "Use document precision", so later
    // document changes don't override it.
    void OnFixApplied(int places)
    {
      // Example: with document precision 2, a Fix to 4 unchecks the option, so
      // CurrentDecimalPlaces returns -1 from then on; a Fix to 2 leaves it as it is. When no
      // CalcCommand has been constructed, there is nothing to update.
      if (places != CalcViewHelpers.DocumentPrecision() && CalcCommand.Instance != null)
        CalcCommand.Instance.UseDocumentPrecision = false;
    }
  }
}
