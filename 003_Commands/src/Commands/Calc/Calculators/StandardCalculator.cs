/*
 * Runs an immediate-execution calculator that holds one pending operator with its left operand,
 * plus a memory register. While digits are typed the number lives in an entry string; otherwise
 * the committed value is used, and CurrentValue picks between them. Choosing an operator first
 * evaluates any pending one, so operations chain left to right with no precedence.
 */
using System;
using System.Globalization;

namespace Commands.Commands.Calc.Calculators;

public class StandardCalculator : CalculatorEngine
{
  enum Operator { None, Add, Subtract, Multiply, Divide, Power }

  const int MaxDigits = 13;

  Operator m_operator;
  double m_operand;
  double m_value;
  string m_entry = "";
  bool m_entering;
  double m_mem;

  public bool MemoryActive { get; private set; }

  public StandardCalculator() => Clear();

  double CurrentValue => m_entering ? ParseInvariant(m_entry) : m_value;

  void ShowValue(double value)
  {
    m_value = value;
    m_entering = false;
    DisplayText = Format(value);
  }

  /// <summary>
  /// Ends entry without updating the display, so the typed number stays visible and the next digit
  /// starts a new one.
  /// </summary>
  void Commit(double value)
  {
    m_value = value;
    m_entering = false;
  }

  protected override void Redisplay()
  {
    if (!m_entering)
      ShowValue(m_value);
  }

  public override void InputDigit(int digit)
  {
    var s = digit.ToString(CultureInfo.InvariantCulture);
    if (!m_entering)
    {
      m_entry = s;
      m_entering = true;
      DisplayText = m_entry;
    }
    else if (m_entry.Length < MaxDigits)
    {
      // MaxDigits caps characters, so a decimal point and a leading 0 count toward it.
      m_entry += s;
      DisplayText = m_entry;
    }
  }

  public override void InputDecimal()
  {
    if (!m_entering)
    {
      m_entry = "0.";
      m_entering = true;
      DisplayText = m_entry;
    }
    else if (!m_entry.Contains("."))
    {
      m_entry += ".";
      DisplayText = m_entry;
    }
  }

  /// <summary>
  /// Only the shown value is reset; the pending operator and operand survive.
  /// </summary>
  public void ClearEntry() => ShowValue(0);

  public override void Clear()
  {
    m_operator = Operator.None;
    m_operand = 0;
    ShowValue(0);
  }

  public override void Add() => SetPendingOperator(Operator.Add);
  public override void Subtract() => SetPendingOperator(Operator.Subtract);
  public override void Multiply() => SetPendingOperator(Operator.Multiply);
  public override void Divide() => SetPendingOperator(Operator.Divide);
  public void Power() => SetPendingOperator(Operator.Power);

  void SetPendingOperator(Operator op)
  {
    // Chaining: 2 + 3 * evaluates to 5, which becomes the operand for the multiply.
    if (m_operator != Operator.None)
      Equals();
    m_operand = CurrentValue;
    m_operator = op;
    Commit(m_operand);
  }

  public void Equals()
  {
    if (m_operator == Operator.None)
      return;

    var x = CurrentValue;
    // Dividing by zero shows 0 and returns before the operator is cleared, so the division stays
    // pending.
    if (m_operator == Operator.Divide && x == 0)
    {
      ShowValue(x);
      return;
    }

    var result = m_operator switch
    {
      Operator.Add => m_operand + x,
      Operator.Subtract => m_operand - x,
      Operator.Multiply => m_operand * x,
      Operator.Divide => m_operand / x,
      Operator.Power => Math.Pow(m_operand, x),
      _ => x,
    };
    ShowValue(result);
    m_operator = Operator.None;
  }

  public void MemoryClear()
  {
    m_mem = 0;
    MemoryActive = false;
  }

  /// <summary>
  /// Store, add and subtract drop any pending operator. MemoryRecall keeps it, so a recalled number
  /// can serve as the second operand.
  /// </summary>
  public void MemoryAdd()
  {
    var x = CurrentValue;
    m_mem += x;
    MemoryActive = true;
    m_operator = Operator.None;
    Commit(x);
  }

  public void MemorySubtract()
  {
    var x = CurrentValue;
    m_mem -= x;
    MemoryActive = true;
    m_operator = Operator.None;
    Commit(x);
  }

  public void MemoryRecall() => ShowValue(m_mem);

  public void MemoryStore()
  {
    var x = CurrentValue;
    m_mem = x;
    MemoryActive = true;
    m_operator = Operator.None;
    Commit(x);
  }

  public void Percent()
  {
    // Scales the current value by the operand and leaves the operator pending. For example, 200 +
    // 10 % shows 20, and Equals then gives 220.
    if (m_operator == Operator.None)
    {
      ShowValue(0);
      return;
    }
    ShowValue(m_operand * CurrentValue / 100.0);
  }

  public void SquareRoot()
  {
    var x = CurrentValue;
    if (x != 0)
      x = Math.Sqrt(x);
    ShowValue(x);
  }

  public void Negate()
  {
    var x = CurrentValue;
    // Zero is left as it is, so negation never produces negative zero.
    if (x != 0)
      x = -x;
    ShowValue(x);
  }

  public void Reciprocal()
  {
    var x = CurrentValue;
    // Zero stays 0 instead of being divided into.
    if (x != 0)
      x = 1 / x;
    ShowValue(x);
  }

  public void Backspace()
  {
    if (!m_entering)
      return;
    m_entry = m_entry.Substring(0, m_entry.Length - 1);
    // Removing the last digit, or leaving only "0", ends entry with 0 displayed.
    if (m_entry.Length == 0 || m_entry == "0")
    {
      ShowValue(0);
      return;
    }
    DisplayText = m_entry;
  }

  public override bool TrySetValue(string text)
  {
    // Text that fails to parse leaves value, entry and display unchanged. The pending operator is
    // kept either way.
    if (!double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out var result))
      return false;

    m_value = result;
    m_entry = Format(result);
    // Not marked as entering, so the next operator uses the parsed value through CurrentValue.
    m_entering = false;
    DisplayText = m_entry;
    return true;
  }
}
