// Stand-in for the host's tab panel start-up hooks: the flag that drops the toolbar customizations at the next start.
namespace Rhino.UI.Internal.TabPanels
{
  public static class NewCallbacks
  {
    public static bool DeleteToolBarCustomizationsFlag { get; private set; }
    public static void SetDeleteToolBarCustomizationsFlag() { DeleteToolBarCustomizationsFlag = true; }
  }
}
