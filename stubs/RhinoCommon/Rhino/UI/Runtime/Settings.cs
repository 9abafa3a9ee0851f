// Stand-in for the host's user-interface timing settings.
namespace Rhino.UI.Runtime
{
  public static class Settings
  {
    /// <summary>Seconds a text box waits after the last keystroke before it tells of its new text.</summary>
    public static double TextChangingEventsDelay { get; set; } = 0.25;
    /// <summary>Seconds a stepper waits after the last step before it tells that stepping is done.</summary>
    public static double StepEventsDelay { get; set; } = 0.25;
  }
}
