/*
 * Runs a reverse Polish calculator with a four-register stack, where index 0 is X and index 1 is
 * Y, plus one memory register. Digits build an entry string that is parsed into X on every
 * keystroke. Two flags decide whether the next digit starts a new entry and whether starting it
 * pushes the stack up first. Binary operations combine Y and X into X and then drop the stack. An
 * error blocks input until Clear or TrySetValue, and a pending Fix waits for a digit giving the
 * number of decimals.
 */
using System;
using System.Globalization;

namespace Commands.Commands.Calc.Calculators;

public class RpnCalculator : CalculatorEngine
{
  const int MaxChars = 22;
  const int MaxDigitsWithoutDecimal = 12;
  const double OverflowLimit = 1.0e12;
  const int StackSize = 4;

  readonly double[] m_stack = new double[StackSize];
  double m_memory;
  string m_entry = string.Empty;

  int m_fixPlaces = 2;
  bool m_fixed;
  bool m_fixPending;
  bool m_errorFlag;
  bool m_decimalInString;
  /// <summary>
  /// Set after results so that the next new entry pushes the result into Y. Enter and Clear reset
  /// it, so the next digit overwrites X instead.
  /// </summary>
  bool m_stackLiftEnabled;
  /// <summary>
  /// True when the next digit or decimal point must start a fresh entry instead of appending.
  /// </summary>
  bool m_newX;

  public event Action<int> FixApplied;

  public RpnCalculator()
  {
    m_newX = true;
    DisplayXRegister();
  }

  void UpdateDisplay(string text)
  {
    DisplayText = text;
  }

  /// <summary>
  /// Clear deals with a pending Fix itself, so while Fix waits for its count only digits get
  /// through.
  /// </summary>
  bool Blocked(bool isDigit, bool isClx)
  {
    if (m_errorFlag && !isClx)
      return true;
    if (m_fixPending && !isDigit && !isClx)
      return true;
    return false;
  }

  public override void InputDigit(int digit)
  {
    if (Blocked(true, false))
      return;

    if (m_fixPending)
    {
      // The digit, 0 to 9, becomes the number of fixed decimals and stays in force until
      // SetDecimalPlaces.
      m_fixPlaces = digit;
      m_fixed = true;
      m_fixPending = false;
      DisplayXRegister();
      m_stackLiftEnabled = true;
      m_newX = true;
      FixApplied?.Invoke(m_fixPlaces);
      return;
    }

    if (m_newX)
    {
      m_newX = false;
      if (m_stackLiftEnabled)
      {
        m_stackLiftEnabled = false;
        LiftStack();
      }
      m_decimalInString = false;
      m_entry = string.Empty;
    }

    int num = m_entry.Length;
    // Without a decimal point the entry stops at 12 characters, and with one at 22. A leading
    // minus sign counts toward both limits.
    if (num != MaxChars && (num != MaxDigitsWithoutDecimal || m_decimalInString))
    {
      m_entry += digit.ToString(CultureInfo.InvariantCulture);
      UpdateDisplay(m_entry);
      m_stack[0] = ParseInvariant(m_entry);
    }
  }

  public override void InputDecimal()
  {
    if (Blocked(false, false))
      return;
    if (m_newX)
    {
      m_newX = false;
      if (m_stackLiftEnabled)
      {
        m_stackLiftEnabled = false;
        LiftStack();
      }
      m_decimalInString = false;
      m_entry = string.Empty;
    }
    if (m_entry.Length != MaxChars && !m_decimalInString)
    {
      m_decimalInString = true;
      m_entry += ".";
      UpdateDisplay(m_entry);
      m_stack[0] = ParseInvariant(m_entry);
    }
  }

  public override void Add()
  {
    if (Blocked(false, false))
      return;
    // For 3 Enter 4 +, Enter copies 3 into Y and the 4 overwrites X, so X ends as 7.
    m_stack[0] += m_stack[1];
    DisplayXRegister();
    DropStack();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public override void Subtract()
  {
    if (Blocked(false, false))
      return;
    m_stack[0] = m_stack[1] - m_stack[0];
    DisplayXRegister();
    DropStack();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public override void Multiply()
  {
    if (Blocked(false, false))
      return;
    m_stack[0] *= m_stack[1];
    DisplayXRegister();
    DropStack();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public override void Divide()
  {
    if (Blocked(false, false))
      return;
    // The check comes first, so a failed division leaves the stack as it was.
    if (m_stack[0] == 0.0)
    {
      m_errorFlag = true;
      UpdateDisplay(Rhino.UI.Localization.LocalizeString("Divide by zero", 4155));
      return;
    }
    m_stack[0] = m_stack[1] / m_stack[0];
    DisplayXRegister();
    DropStack();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Enter()
  {
    if (Blocked(false, false))
      return;
    // Enter copies X into Y and turns lift off, so the next digit replaces the copy in X.
    LiftStack();
    DisplayXRegister();
    m_stackLiftEnabled = false;
    m_newX = true;
  }

  public void ChangeSign()
  {
    if (Blocked(false, false))
      return;
    // Only the sign of the entry text is toggled and entry does not end, so further digits append
    // after a leading minus.
    if (m_stack[0] != 0.0)
    {
      m_stack[0] = -m_stack[0];
      if (m_entry.Length > 0 && m_entry[0] == '-')
        m_entry = m_entry.Substring(1);
      else
        m_entry = "-" + m_entry;
      UpdateDisplay(m_entry);
    }
  }

  public void Exponent()
  {
    if (Blocked(false, false))
      return;
    // Rejects zero raised to a negative or zero power, and a negative base with a non-integer
    // exponent. With Y -2, X 3 gives -8, while X 0.5 is an error.
    if ((m_stack[1] == 0.0 && m_stack[0] < 0.0) || (m_stack[1] == 0.0 && m_stack[0] == 0.0) || (m_stack[1] < 0.0 && Math.Floor(m_stack[0]) != m_stack[0]))
    {
      m_errorFlag = true;
      UpdateDisplay(Rhino.UI.Localization.LocalizeString("Invalid operation", 4156));
      return;
    }
    m_stack[0] = Math.Pow(m_stack[1], m_stack[0]);
    DisplayXRegister();
    DropStack();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Store()
  {
    if (Blocked(false, false))
      return;
    DisplayXRegister();
    m_memory = m_stack[0];
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Recall()
  {
    if (Blocked(false, false))
      return;
    // Lifts whatever the lift flag says, so X is pushed into Y before memory is copied in.
    LiftStack();
    m_stack[0] = m_memory;
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Swap()
  {
    if (Blocked(false, false))
      return;
    double x = m_stack[0];
    m_stack[0] = m_stack[1];
    m_stack[1] = x;
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void RollDown()
  {
    if (Blocked(false, false))
      return;
    // A stack of 1, 2, 3, 4 from X upward becomes 2, 3, 4, 1.
    double num = m_stack[0];
    for (int i = 0; i < StackSize - 1; i++)
      m_stack[i] = m_stack[i + 1];
    m_stack[StackSize - 1] = num;
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void SquareRoot()
  {
    if (Blocked(false, false))
      return;
    if (m_stack[0] < 0.0)
    {
      m_errorFlag = true;
      UpdateDisplay(Rhino.UI.Localization.LocalizeString("Invalid operation", 3714));
      return;
    }
    m_stack[0] = Math.Sqrt(m_stack[0]);
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Reciprocal()
  {
    if (Blocked(false, false))
      return;
    if (m_stack[0] == 0.0)
    {
      m_errorFlag = true;
      UpdateDisplay(Rhino.UI.Localization.LocalizeString("Divide by zero", 4145));
      return;
    }
    m_stack[0] = 1.0 / m_stack[0];
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public void Percent()
  {
    if (Blocked(false, false))
      return;
    // Y is kept: with Y 200 and X 15, X becomes 30, and a following + gives 230.
    m_stack[0] = m_stack[1] * m_stack[0] / 100.0;
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
  }

  public override bool TrySetValue(string text)
  {
    if (!double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out var result))
      return false;
    // Not gated by Blocked, so this also ends an error state. A pending Fix stays pending.
    m_errorFlag = false;
    m_stack[0] = result;
    DisplayXRegister();
    m_stackLiftEnabled = true;
    m_newX = true;
    return true;
  }

  public void Fix()
  {
    if (Blocked(false, false))
      return;
    m_fixPending = true;
  }

  public override void Clear()
  {
    // With a Fix pending, Clear only cancels it. Otherwise it clears the error and zeroes X,
    // leaving Y, the upper registers and memory as they were.
    if (m_fixPending)
    {
      m_fixPending = false;
      return;
    }
    m_errorFlag = false;
    m_stack[0] = 0.0;
    DisplayXRegister();
    m_stackLiftEnabled = false;
    m_newX = true;
  }

  public void Delete()
  {
    if (Blocked(false, false))
      return;
    int num = m_entry.Length;
    if (!m_newX && num != 0)
    {
      if (m_entry[num - 1] == '.')
        m_decimalInString = false;
      m_entry = m_entry.Substring(0, num - 1);
      UpdateDisplay(m_entry);
      m_stack[0] = ParseInvariant(m_entry);
    }
  }

  void LiftStack()
  {
    // Runs from the top down so each register moves before it is overwritten. The top value is
    // lost and X stays duplicated in Y.
    for (int i = StackSize - 1; i > 0; i--)
      m_stack[i] = m_stack[i - 1];
  }

  void DropStack()
  {
    // The top register is not cleared, so its value ends up in both of the two highest slots.
    for (int i = 1; i < StackSize - 1; i++)
      m_stack[i] = m_stack[i + 1];
  }

  void DisplayXRegister()
  {
    double num = m_stack[0];
    if (num >= OverflowLimit || num <= -OverflowLimit)
    {
      UpdateDisplay(Rhino.UI.Localization.LocalizeString("Overflow error", 4157));
      m_errorFlag = true;
    }
    else
    {
      // The formatted text becomes the entry, so ChangeSign toggles the sign of the shown result.
      m_entry = Format(num);
      UpdateDisplay(m_entry);
    }
  }

  protected override string Format(double d)
  {
    if (m_fixed)
    {
      int num = ((m_fixPlaces > 0) ? m_fixPlaces : 0);
      return d.ToString("F" + num.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture).Replace(',', '.');
    }
    return base.Format(d);
  }

  public override void SetDecimalPlaces(int places)
  {
    // Setting decimal places directly leaves fixed mode and cancels a pending Fix.
    m_fixed = false;
    m_fixPending = false;
    base.SetDecimalPlaces(places);
  }

  protected override void Redisplay()
  {
    // Skipped during an error so the error message stays on display.
    if (!m_errorFlag)
      DisplayXRegister();
  }
}
