// Stand-in for the host's command-line text option value.
namespace Rhino.Input.Custom
{
  public class OptionString
  {
    public OptionString(string initialValue) { CurrentValue = initialValue ?? string.Empty; }
    public string CurrentValue { get; set; }
  }
}
