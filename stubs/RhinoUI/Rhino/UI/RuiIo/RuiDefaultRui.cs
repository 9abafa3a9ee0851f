// Stand-in for the host's default toolbar file, as its public toolbar file API gives it: the loaded file of the default id,
// or, when none was loaded, an empty one held in memory.
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.RuiIo
{
  public static class RuiDefaultRui
  {
    /// <summary>The ids of the default file's main and standard toolbar groups.</summary>
    public static readonly System.Guid MainToolBarGroupId = new System.Guid("C3E0A4B6-5D21-4F8E-9B7A-1E2D3C4B5A61");
    public static readonly System.Guid StandardToolBarGroupId = new System.Guid("C3E0A4B6-5D21-4F8E-9B7A-1E2D3C4B5A62");
    public static RuiFile File
    {
      get
      {
        var cache = RuiCache.GlobalInstance;
        if (!cache.TryGetRuiFile(Internal.RuiIo.RuiDefaultRui.Id, out var file))
        {
          file = new RuiFile(Internal.RuiIo.RuiDefaultRui.Id, null) { Alias = "default" };
          cache.TryAddRuiFile(file);
        }
        return file;
      }
    }
  }
}
