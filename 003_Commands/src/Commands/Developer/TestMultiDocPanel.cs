using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Registers the per-document test panel, MultiDocPanel.
  /// </summary>
  public static class TestMultiDocPanel
  {
    /// <summary>
    /// Registers the panel on the first call only.
    /// </summary>
    internal static void RegisterPanel()
    {
      if (Panels.IsPanelRegistered(typeof(MultiDocPanel).GUID))
        return;
      Panels.RegisterPanel(CommandsPlugIn.Instance, typeof(MultiDocPanel), "Multi Doc Panel", (System.Drawing.Icon)null, PanelType.PerDoc);
    }
  }
}
