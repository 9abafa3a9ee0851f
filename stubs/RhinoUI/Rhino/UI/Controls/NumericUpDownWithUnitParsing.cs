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
    public bool ShowBorder { get; set; } = true;
    public bool ShowStepper { get; set; } = true;
    /// <summary>True when Enter in the box commits the value rather than going to the dialog's default button.</summary>
    public bool WantReturn { get; set; }
    public NumericUpDownWithUnitParsingUpdateMode ValueUpdateMode { get; set; } = NumericUpDownWithUnitParsingUpdateMode.OnValid;
    public bool IsValid => !double.IsNaN(Value);
    public UnitSystem UnitSystem { get; set; } = UnitSystem.None;
    /// <summary>Raised when typing in the box is done (the box loses the focus).</summary>
    public event EventHandler TextChangingDone;
    /// <summary>Raised when a step of the stepper is done.</summary>
    public event EventHandler SteppingDone;
    protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); TextChangingDone?.Invoke(this, EventArgs.Empty); }
    public void UseViewModelUnits(ViewModel viewModel) { if (viewModel != null) UnitSystem = viewModel.UnitSystem; }
    /// <summary>Raises the change events held back by the update mode: the stand-in's box holds none (its value is set at once).</summary>
    public void FlushPendingChangeEvents() { }
  }
}
