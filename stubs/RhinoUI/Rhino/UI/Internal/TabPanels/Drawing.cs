// Stand-in for the host's tab panel drawing measures.
namespace Rhino.UI.Internal.TabPanels
{
  public static class Drawing
  {
    /// <summary>The size of the icons on panel tabs.</summary>
    public static Eto.Drawing.Size TabIconSize => new Eto.Drawing.Size(16, 16);
  }
}
