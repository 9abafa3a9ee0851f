// Stand-in for the host's tab panel system state: the host's panels are ready once it runs.
namespace Rhino.UI.Internal.TabPanels
{
  public static class NamedCallbacks
  {
    public static bool TabPanelsInitialized { get; set; } = true;
    /// <summary>Set when the toolbar customizations are to be dropped at the next start.</summary>
    public static bool DeleteToolBarCustomizationsFlag { get; private set; }
    public static void SetDeleteToolBarCustomizationsFlag() { DeleteToolBarCustomizationsFlag = true; }
  }
}
