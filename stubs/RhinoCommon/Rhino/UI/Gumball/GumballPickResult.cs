// Stand-in for the host's gumball pick result.
namespace Rhino.UI.Gumball
{
  public class GumballPickResult
  {
    public GumballMode Mode { get; internal set; } = GumballMode.None;
    public void SetToDefault() { Mode = GumballMode.None; }
  }
}
