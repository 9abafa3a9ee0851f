// Stand-in for the host's command-line on/off option value.
namespace Rhino.Input.Custom
{
  public class OptionToggle
  {
    public OptionToggle(bool initialValue, string offValue, string onValue)
    {
      CurrentValue = initialValue; OffValue = offValue; OnValue = onValue;
    }
    public bool CurrentValue { get; set; }
    /// <summary>The value holds nothing to release.</summary>
    public void Dispose() { }
    internal string OffValue { get; }
    internal string OnValue { get; }
    internal string Text => CurrentValue ? OnValue : OffValue;
  }
}
