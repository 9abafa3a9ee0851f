// Stand-in for the host's number box that reads numbers with units: an Eto numeric stepper.
using System;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class NumericUpDownWithUnitParsing : NumericStepper
  {
    public NumericUpDownWithUnitParsing() : this(false) { }
    public NumericUpDownWithUnitParsing(bool snapForSizingMode = false, bool useKeyDown = false) { MinValue = double.MinValue; MaxValue = double.MaxValue; }
    /// <summary>A box that reads typed numbers with units (useParsing), or plain numbers.</summary>
    public NumericUpDownWithUnitParsing(bool useParsing) : this(false, false) { UseParsing = useParsing; }
    public bool UseParsing { get; } = true;
    /// <summary>A box that shows the unit after the number (useUnitSuffix).</summary>
    public NumericUpDownWithUnitParsing(bool useUnitSuffix, bool snapForSizingMode = false, bool useKeyDown = false) : this(snapForSizingMode, useKeyDown) { UseUnitSuffix = useUnitSuffix; }
    public bool UseUnitSuffix { get; }
    /// <summary>A box that also takes lengths in layout (page) units (allowLayoutUnits).</summary>
    public NumericUpDownWithUnitParsing(bool allowLayoutUnits, bool useUnitSuffix = false, bool snapForSizingMode = false, bool useKeyDown = false) : this(useUnitSuffix, snapForSizingMode, useKeyDown) { AllowLayoutUnits = allowLayoutUnits; }
    public bool AllowLayoutUnits { get; }
    /// <summary>A box that shows the number to full precision (precise).</summary>
    public NumericUpDownWithUnitParsing(bool precise, bool allowLayoutUnits = false, bool useUnitSuffix = false, bool snapForSizingMode = false, bool useKeyDown = false) : this(allowLayoutUnits, useUnitSuffix, snapForSizingMode, useKeyDown) { if (precise) MaximumDecimalPlaces = 15; }
    /// <summary>A box whose typed text may be a negative number (allowNegative); the limits still hold.</summary>
    public NumericUpDownWithUnitParsing(bool allowNegative, bool precise = false, bool allowLayoutUnits = false, bool useUnitSuffix = false, bool snapForSizingMode = false, bool useKeyDown = false) : this(precise, allowLayoutUnits, useUnitSuffix, snapForSizingMode, useKeyDown) { AllowNegative = allowNegative; }
    public bool AllowNegative { get; }
    public bool ShowBorder { get; set; } = true;
    public bool ShowStepper { get; set; } = true;
    /// <summary>True when Enter in the box commits the value rather than going to the dialog's default button.</summary>
    public bool WantReturn { get; set; }
    /// <summary>True when Escape in the box clears its value.</summary>
    public bool EscKeyDeletesValue { get; set; }
    public NumericUpDownWithUnitParsingUpdateMode ValueUpdateMode { get; set; } = NumericUpDownWithUnitParsingUpdateMode.OnValid;
    public bool IsValid => !double.IsNaN(Value);
    public UnitSystem UnitSystem { get; set; } = UnitSystem.None;
    /// <summary>Raised when typing in the box is done (the box loses the focus).</summary>
    public event EventHandler TextChangingDone;
    /// <summary>Raised when a step of the stepper is done.</summary>
    public event EventHandler SteppingDone;
    /// <summary>Raised when the stepper starts a step (the stand-in's stepper is stepped from code, and raises none).</summary>
#pragma warning disable 67
    public event EventHandler SteppingStarted;
#pragma warning restore 67
    /// <summary>Raised when typing in the box starts.</summary>
    public event EventHandler TextChangingStarted;
    /// <summary>Raised when the box's text (the number as shown) changes.</summary>
    public event EventHandler TextChanged;
    /// <summary>The colours of the text: while it is no number, while the alternate text shows, and of the number.</summary>
    public Eto.Drawing.Color InvalidTextColor { get; set; }
    public Eto.Drawing.Color AlternateTextColor { get; set; }
    public Eto.Drawing.Color NumericTextColor { get; set; }
    protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); TextChangingDone?.Invoke(this, EventArgs.Empty); }
    public void UseViewModelUnits(ViewModel viewModel) { if (viewModel != null) UnitSystem = viewModel.UnitSystem; }
    /// <summary>Raises the change events held back by the update mode: the stand-in's box holds none (its value is set at once).</summary>
    public void FlushPendingChangeEvents() { }
    /// <summary>Raised when the box's text is edited to a new value.</summary>
    public event EventHandler AlternateTextChanged;
    string m_alternate_text;
    /// <summary>The text shown in place of the number (while IsAlternateTextVisible).</summary>
    public string AlternateText
    {
      get { return m_alternate_text; }
      set { if (m_alternate_text == value) return; m_alternate_text = value; AlternateTextChanged?.Invoke(this, EventArgs.Empty); }
    }
    public bool IsAlternateTextVisible { get; set; }
    /// <summary>Text shown before the number (e.g. a delta sign).</summary>
    public string Prefix { get; set; }
    /// <summary>The box's text: the number as shown.</summary>
    public string Text { get => Value.ToString(System.Globalization.CultureInfo.InvariantCulture); set { TextChangingStarted?.Invoke(this, EventArgs.Empty); if (double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var v)) Value = v; } }
    /// <summary>True when Enter in the box, inside a panel, commits the value.</summary>
    public bool WantReturnInPanel { get; set; }
    /// <summary>True to show the number as a distance in the set length units.</summary>
    public bool UseDistanceDisplayMode { get; set; }
    public DistanceDisplayMode DistanceDisplayMode { get; private set; }
    public void SetFormatLengthUnits(UnitSystem units, DistanceDisplayMode mode) { UnitSystem = units; DistanceDisplayMode = mode; }
    /// <summary>Reads the typed text; raises TextChanged when it changes.</summary>
    public UnitParsingTextProvider UnitParsingProvider { get; } = new UnitParsingTextProvider();
    public sealed class UnitParsingTextProvider
    {
      public event EventHandler TextChanged;
      internal void RaiseTextChanged() { TextChanged?.Invoke(this, EventArgs.Empty); }
    }
    /// <summary>Raised when Increment is set to a new step.</summary>
    public event EventHandler IncrementChanged;
    public new double Increment { get => base.Increment; set { if (base.Increment == value) return; base.Increment = value; IncrementChanged?.Invoke(this, EventArgs.Empty); } }
    /// <summary>Sets the field when the value differs; true when it changed.</summary>
    protected bool SetProperty<T>(T value, ref T field) { if (System.Collections.Generic.EqualityComparer<T>.Default.Equals(field, value)) return false; field = value; return true; }
    /// <summary>True to show the number again once the value changes.</summary>
    public bool HideAlternateTextWhenValueChanges { get; set; }
    /// <summary>The ways the stepper may step from the current value.</summary>
    public StepperValidDirections ValidDirection { get; set; } = StepperValidDirections.Both;
    /// <summary>Sets the ways the stepper may step from the value's place in its range.</summary>
    protected virtual void UpdateValidDirection()
    {
      var d = StepperValidDirections.None;
      if (Value < MaxValue) d |= StepperValidDirections.Up;
      if (Value > MinValue) d |= StepperValidDirections.Down;
      ValidDirection = d;
    }
    /// <summary>The value one step (of the increment) up or down from current, kept in the range.</summary>
    protected virtual double UpdateValueForStepWheelOrDrag(double current, bool up, int dragDistance = -1)
    {
      double next = current + (up ? Increment : -Increment);
      return Math.Max(MinValue, Math.Min(MaxValue, next));
    }
    /// <summary>Steps the value once, as the stepper's arrow or the mouse wheel does, when the direction is valid.</summary>
    public void PerformStep(bool up)
    {
      if ((ValidDirection & (up ? StepperValidDirections.Up : StepperValidDirections.Down)) == 0) return;
      Value = UpdateValueForStepWheelOrDrag(Value, up);
    }
    protected override void OnValueChanged(EventArgs e) { if (HideAlternateTextWhenValueChanges) IsAlternateTextVisible = false; base.OnValueChanged(e); UpdateValidDirection(); TextChanged?.Invoke(this, EventArgs.Empty); }
  }
}
