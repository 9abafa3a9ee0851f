// Stand-in for the host's status bar of the main window (the window is not drawn; the panes keep their state).
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public static class StatusBar
  {
    /// <summary>The state of the missing assets pane ("Check", "Off"...) by document serial number.</summary>
    public static System.Collections.Generic.Dictionary<uint, string> MissingAssetsPane { get; } = new System.Collections.Generic.Dictionary<uint, string>();

    /// <summary>Sets the missing assets pane of the document ("doc") to the state ("activateParam").</summary>
    public static void ActivateMissingAssetsPane(Rhino.Runtime.NamedParametersEventArgs args)
    {
      if (args != null && args.TryGetUnsignedInt("doc", out uint doc) && args.TryGetString("activateParam", out string state))
        MissingAssetsPane[doc] = state;
    }
  }
}
