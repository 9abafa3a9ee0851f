using System;
using Rhino.UI.Controls;
namespace Commands.Commands.ArrayCurveAdvanced;
/// <summary>
/// <see cref="NumericUpDownWithUnitParsing"/> with "auto" at the low end: once the
/// value reaches <see cref="NumericStepper.MinValue"/>, stepping down is still
/// allowed so the value can go to "Auto" (0).
/// </summary>
public sealed class ObjectCountStepper : NumericUpDownWithUnitParsing
{
    /// <summary>
    /// Number of objects "Auto" would produce at current settings. With one or
    /// fewer possible objects, Auto is pointless, so the stepper withholds the
    /// Down enablement.
    /// </summary>
    public Func<int> AutoCount { get; set; }

    /// <summary>
    /// The base(true) flag is passed through unchanged.
    /// </summary>
    public ObjectCountStepper() : base(true)
    {
        // text edits change the count without MinValue being involved, so the
        // inherited boundary logic alone won't fire for them
        AlternateTextChanged += (_, _) => UpdateValidDirection();
    }

    protected override void UpdateValidDirection()
    {
        // The base sets directions from the range first; Down is only added on top of that.
        base.UpdateValidDirection();
        // at the floor, Down now means "Auto" rather than "end of range",
        // but only when at least two objects are possible
        if (Value <= MinValue && (AutoCount?.Invoke() ?? 0) > 1)
            ValidDirection |= Eto.Forms.StepperValidDirections.Down;
    }

    protected override double UpdateValueForStepWheelOrDrag(double current, bool up, int dragDistance = -1)
    {
        double next = base.UpdateValueForStepWheelOrDrag(current, up, dragDistance);
        // Only stepping away from Auto (0) is adjusted, and other values keep the base result.
        if (current != 0)
            return next;

        int auto = AutoCount?.Invoke() ?? 0;
        // With no AutoCount or a count of zero, the base result stands.
        if (auto <= 0)
            return next;

        // stepping out of Auto continues from the automatic count
        return next + auto;
    }
}
