using System;
using System.Drawing;
using System.Globalization;

using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Input.Custom;

using Eto.Forms;

using Commands.Commands.Calc.Commands;
using Commands.Commands.Calc.Calculators;
using Rhino.Resources;

namespace Commands.Commands.Calc.Views
{
  /// <summary>
  /// Base for the standard and RPN calculator views. Each view owns a display, the
  /// scaling and precision behaviour, and send-to-command-line. A subclass supplies
  /// the engine, the button grid, and how special keystrokes are handled.
  /// </summary>
  abstract class CalculatorView : Panel
  {
    protected readonly TextBox m_display = CalcViewHelpers.Display();

    protected CalculatorView() { }

    ImageButton m_go;
    Control[][] m_rows;

    /// <summary>The calculator behind this view.</summary>
    protected abstract CalculatorEngine Engine { get; }

    /// <summary>How many rows the button grid has, excluding the display.</summary>
    protected abstract int RowCount { get; }

    /// <summary>Wire up the display, the buttons and the key handling.</summary>
    protected void SetupView()
    {
      // Subclasses must call this once their engine exists, because it reads Engine and builds the
      // rows through abstract members.
      m_display.Text = Engine.DisplayText;
      m_go = CalcViewHelpers.ImageKey(ResourceIds.RunSvg, Localization.LocalizeString("Send to command line", 4170), OnGo);
      m_rows = BuildRows();
      m_display.ContextMenu = BuildDisplayMenu();
      KeyDown += HandleKeyDown;
      // Fonts follow the panel size, so each resize recomputes them.
      SizeChanged += (s, e) => ApplyFont();
      ApplyScaling();
      ApplyPrecision();
      RefreshDisplay();
    }

    /// <summary>Return the engine to a blank start.</summary>
    public void Clear() => Do(() => { Engine.Clear(); });

    /// <summary>Copy the result to the clipboard.</summary>
    public void Copy() => Clipboard.Instance.Text = Engine.DisplayText;

    /// <summary>Paste a number from the clipboard.</summary>
    public void Paste()
    {
      var text = Clipboard.Instance.Text;
      if (string.IsNullOrEmpty(text)) return;
      // Empty or unparseable clipboard text leaves the engine unchanged. A parsed value goes in as
      // round-trip ("R") invariant text, so it does not depend on the culture.
      if (RhinoMath.TryParseNumber(text.Trim(), out double value))
        Do(() => { Engine.TrySetValue(value.ToString("R", CultureInfo.InvariantCulture)); });
    }

    /// <summary>Re-read the document's display precision and redraw.</summary>
    public void ApplyPrecision()
    {
      Engine.SetDecimalPlaces(CalcViewHelpers.CurrentDecimalPlaces());
      RefreshDisplay();
    }

    /// <summary>Rebuild the layout for the current font choice.</summary>
    public void ApplyScaling()
    {
      // Content is rebuilt because the font choice can change the layout, not just the glyph
      // sizes.
      Content = CalcViewHelpers.BuildScaled(m_display, m_go, m_rows);
      ApplyFont();
    }

    void ApplyFont()
    {
      bool multiple = CalcCommand.Instance?.ScaleText ?? true;
      // The display counts as one more row. For example, a 300-pixel-high view with 5 button rows
      // gives 300 / 6 = 50 per row.
      float buttonHeight = (float)Height / (RowCount + 1);
      m_display.Font = CalcViewHelpers.ComputeFont(multiple, buttonHeight);

      foreach (Control[] row in m_rows)
      {
        // Width is divided per row, so rows with fewer buttons get wider buttons and can fit
        // larger text.
        float buttonWidth = (float)Width / row.Length;
        foreach (Control control in row)
          if (control is Button button)
            button.Font = CalcViewHelpers.ComputeFont(multiple, buttonHeight, buttonWidth, button.Text);
      }

      CalcViewHelpers.ScaleIcon(m_go, ResourceIds.RunSvg, multiple, buttonHeight);
    }

    /// <summary>The rows of buttons, each row's length being its column count.</summary>
    protected abstract Control[][] BuildRows();

    /// <summary>Handle a keystroke the view does not translate itself. Return whether it was handled.</summary>
    protected abstract bool OnSpecialKey(Keys key);

    /// <summary>Apply a mutation and redraw.</summary>
    protected void Do(Action action)
    {
      action();
      RefreshDisplay();
    }

    /// <summary>Apply an action and report the key handled, for key-event shortcuts.</summary>
    protected static bool Handled(Action action)
    {
      action();
      return true;
    }

    /// <summary>Show the display text.</summary>
    protected virtual void RefreshDisplay() => m_display.Text = Engine.DisplayText;

    /// <summary>A button for one digit.</summary>
    protected Button Digit(int n) => CalcViewHelpers.Key(n.ToString(), () => Do(() => { Engine.InputDigit(n); }));

    /// <summary>
    /// Sends the display text to the command line, with true as the second argument to
    /// SendKeystrokes.
    /// </summary>
    void OnGo() => RhinoApp.SendKeystrokes(Engine.DisplayText, true);

    protected Command CopyCommand()
    {
      var cmd = new Command { MenuText = Localization.LocalizeString("Copy", 4171) };
      cmd.Executed += (sender, e) => Copy();
      return cmd;
    }

    /// <summary>The right-click menu for the display.</summary>
    protected virtual ContextMenu BuildDisplayMenu() => new ContextMenu(CopyCommand());

    /// <summary>Digits, operators and punctuation, which every calculator responds to the same way.</summary>
    void HandleKeyDown(object sender, KeyEventArgs e)
    {
      // Top-row and keypad digits are mapped by their offset from 0, which assumes each range is
      // contiguous in the Keys enum.
      if (e.Key >= Keys.D0 && e.Key <= Keys.D9)
        Engine.InputDigit((int)e.Key - (int)Keys.D0);
      else if (e.Key >= Keys.Keypad0 && e.Key <= Keys.Keypad9)
        Engine.InputDigit((int)e.Key - (int)Keys.Keypad0);
      else switch (e.Key)
      {
        case Keys.Minus: case Keys.Subtract: Engine.Subtract(); break;
        case Keys.Divide: Engine.Divide(); break;
        case Keys.Add: Engine.Add(); break;
        case Keys.Multiply: Engine.Multiply(); break;
        case Keys.Decimal: case Keys.Period: Engine.InputDecimal(); break;
        case Keys.Escape: Engine.Clear(); break;
        // Keys not handled by the subclass return early, so the event stays unhandled and the
        // display is not redrawn.
        default: if (!OnSpecialKey(e.Key)) return; break;
      }

      e.Handled = true;
      RefreshDisplay();
    }
  }
}
