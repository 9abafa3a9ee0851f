// Stand-in for the host's tab panel system state: the host's panels are ready once it runs.
namespace Rhino.UI.Internal.TabPanels
{
  public static class NamedCallbacks
  {
    public static bool TabPanelsInitialized { get; set; } = true;
  }
}
