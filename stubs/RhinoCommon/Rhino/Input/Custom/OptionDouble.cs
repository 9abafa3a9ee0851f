// Stand-in for the host's command-line number option value.
namespace Rhino.Input.Custom
{
  /// <summary>
  /// A plain holder of the option's value and limits; unlike RhinoCommon's OptionDouble, this stub
  /// does not implement IDisposable, so it cannot go in a using statement.
  /// </summary>
  public class OptionDouble
  {
    public OptionDouble(double initialValue) { CurrentValue = initialValue; }
    /// <summary>The value holds nothing to release.</summary>
    public void Dispose() { }
    public OptionDouble(double initialValue, double lowerLimit, double upperLimit)
    {
      // An unset limit is no limit.
      CurrentValue = initialValue; LowerLimit = lowerLimit; UpperLimit = upperLimit; HasLower = lowerLimit != RhinoMath.UnsetValue; HasUpper = upperLimit != RhinoMath.UnsetValue;
    }
    public OptionDouble(double initialValue, bool setLowerLimit, double limit)
    {
      CurrentValue = initialValue;
      if (setLowerLimit) { LowerLimit = limit; HasLower = true; } else { UpperLimit = limit; HasUpper = true; }
    }
    public double CurrentValue { get; set; }
    internal double LowerLimit { get; }
    internal double UpperLimit { get; }
    internal bool HasLower { get; }
    internal bool HasUpper { get; }
    internal bool Accepts(double v) { return (!HasLower || v >= LowerLimit) && (!HasUpper || v <= UpperLimit); }
  }
}
