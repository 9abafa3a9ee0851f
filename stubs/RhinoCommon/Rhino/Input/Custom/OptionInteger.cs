// Stand-in for the host's command-line integer option value.
namespace Rhino.Input.Custom
{
  /// <summary>
  /// A plain holder of the option's value and limits; unlike RhinoCommon's OptionInteger, this stub
  /// does not implement IDisposable, so using statements won't compile.
  /// </summary>
  public class OptionInteger
  {
    public OptionInteger(int initialValue) { CurrentValue = initialValue; }
    /// <summary>The value holds nothing to release.</summary>
    public void Dispose() { }
    public OptionInteger(int initialValue, int lowerLimit, int upperLimit)
    {
      CurrentValue = initialValue; LowerLimit = lowerLimit; UpperLimit = upperLimit; HasLower = HasUpper = true;
    }
    public OptionInteger(int initialValue, bool setLowerLimit, int limit)
    {
      CurrentValue = initialValue;
      if (setLowerLimit) { LowerLimit = limit; HasLower = true; } else { UpperLimit = limit; HasUpper = true; }
    }
    public int CurrentValue { get; set; }
    internal int LowerLimit { get; }
    internal int UpperLimit { get; }
    internal bool HasLower { get; }
    internal bool HasUpper { get; }
    internal bool Accepts(int v) { return (!HasLower || v >= LowerLimit) && (!HasUpper || v <= UpperLimit); }
  }
}
