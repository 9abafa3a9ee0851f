/*
 * The standard calculator panel: a StandardCalculator engine, its key grid, and its keyboard and
 * right-click mappings. The base view reaches the engine through Engine and lays out the seven
 * rows from BuildRows, whose count RowCount reports. Every key except C wraps one engine operation
 * in Do, while C calls the view's Clear. After each base display refresh, the view enables or
 * disables the MC and MR keys to match the engine's MemoryActive flag, using references it keeps
 * from BuildRows.
 */
using System;
using Commands.Commands.Calc.Calculators;
using Eto;
using Eto.Forms;
using Rhino.UI;

namespace Commands.Commands.Calc.Views
{
  // The standard calculator — its engine is the StandardCalculator, so every key below is a
  // one-operation delegate; the keyboard and the key faces all share the same engine handlers.
  internal class StandardCalculatorView : CalculatorView
  {
    /// <summary>
    /// Kept only so RefreshDisplay can enable MC and MR while the engine reports MemoryActive; both
    /// are assigned inside BuildRows.
    /// </summary>
    Button m_mc, m_mr;
    /// <summary>
    /// Initialized before the constructor body runs, so the engine exists when SetupView builds the
    /// key lambdas that capture it.
    /// </summary>
    readonly StandardCalculator m_engine = new StandardCalculator();

    public StandardCalculatorView()
    {
      SetupView();
    }

    protected override CalculatorEngine Engine
    {
      get { return m_engine; }
    }

    protected override int RowCount
    {
      // Must equal the number of arrays BuildRows returns: seven, from the memory row down to the
      // ± 0 . = row.
      get { return 7; }
    }

    protected override Control[][] BuildRows()
    {
      // The memory row has five keys and the rest have four; MC and MR are captured into fields as
      // the array is built.
      return new[]
      {
       new[]{ m_mc = CalcViewHelpers.Key(Localization.LocalizeString("MC", 0x1063), Localization.LocalizeString("Memory clear", 0x1064), () => Do(m_engine.MemoryClear)),
              m_mr = CalcViewHelpers.Key(Localization.LocalizeString("MR", 0x1067), Localization.LocalizeString("Memory recall", 0x1068), () => Do(m_engine.MemoryRecall)),
              CalcViewHelpers.Key(Localization.LocalizeString("M+", 0x106F), Localization.LocalizeString("Memory add", 0x1070), () => Do(m_engine.MemoryAdd)),
              CalcViewHelpers.Key(Localization.LocalizeString("M-", 0x1079), Localization.LocalizeString("Memory subtract", 0x107A), () => Do(m_engine.MemorySubtract)),
              CalcViewHelpers.Key(Localization.LocalizeString("MS", 0x106B), Localization.LocalizeString("Memory store", 0x106C), () => Do(m_engine.MemoryStore)) },
       new[]{ CalcViewHelpers.Key("%", Localization.LocalizeString("Percent", 0x106A), () => Do(m_engine.Percent)),
              CalcViewHelpers.Key(Localization.LocalizeString("CE", 0x105F), Localization.LocalizeString("Clear entry", 0x1060), () => Do(m_engine.ClearEntry)),
              CalcViewHelpers.Key(Localization.LocalizeString("C", 0x1061), Localization.LocalizeString("Clear all", 0x1062), Clear),
              CalcViewHelpers.Key("←", Localization.LocalizeString("Backspace", 0x105E), () => Do(m_engine.Backspace)) },
       new[]{ CalcViewHelpers.Key("yˣ", Localization.LocalizeString("Exponent", 0x107B), () => Do(m_engine.Power)),
              CalcViewHelpers.Key("√", Localization.LocalizeString("Square root", 0x1066), () => Do(m_engine.SquareRoot)),
              CalcViewHelpers.Key("x⁻¹", Localization.LocalizeString("Reciprocal", 0x106E), () => Do(m_engine.Reciprocal)),
              CalcViewHelpers.Key("÷", Localization.LocalizeString("Divide", 0x1065), () => Do(m_engine.Divide)) },
       new[]{ Digit(7), Digit(8), Digit(9),
              CalcViewHelpers.Key("x", Localization.LocalizeString("Multiply", 0x1069), () => Do(m_engine.Multiply)) },
       new[]{ Digit(4), Digit(5), Digit(6),
              CalcViewHelpers.Key("-", Localization.LocalizeString("Subtract", 0x106D), () => Do(m_engine.Subtract)) },
       new[]{ Digit(1), Digit(2), Digit(3),
              CalcViewHelpers.Key("+", Localization.LocalizeString("Add", 0x1072), () => Do(m_engine.Add)) },
       new[]{ CalcViewHelpers.Key("±", Localization.LocalizeString("Change sign", 0x1071), () => Do(m_engine.Negate)),
              Digit(0),
              CalcViewHelpers.Key(".", () => Do(m_engine.InputDecimal)),
              CalcViewHelpers.Key("=", Localization.LocalizeString("Equals", 0x1073), () => Do(m_engine.Equals)) }
      };
    }

    protected override void RefreshDisplay()
    {
      // The base refresh runs first, then the memory keys' enabled state is re-derived on every
      // refresh, so MC and MR grey out as soon as memory becomes inactive.
      base.RefreshDisplay();
      var active = m_engine.MemoryActive;
      // Both fields stay null until BuildRows runs; m_mr is assigned right after m_mc in the same
      // initializer, so checking m_mc covers both.
      if (m_mc != null)
      {
        m_mc.Enabled = active;
        m_mr.Enabled = active;
      }
    }

    protected override ContextMenu BuildDisplayMenu()
    {
      // Paste sits beside the shared copy command in the display's right-click menu.
      var paste = new Command { MenuText = Localization.LocalizeString("Paste", 0x1074) };
      paste.Executed += (s, e) => Paste();
      return new ContextMenu(CopyCommand(), paste);
    }

    protected override bool OnSpecialKey(Keys key)
    {
      // Unlike the RPN view, Delete clears only the current entry while Backspace removes one
      // character, and Enter acts as the = key; any other key returns false and is not handled
      // here.
      switch (key)
      {
        case Keys.Backspace:
          return Handled(m_engine.Backspace);
        case Keys.Delete:
          return Handled(m_engine.ClearEntry);
        case Keys.Enter:
          return Handled(m_engine.Equals);
        default:
          return false;
      }
    }
  }
}
