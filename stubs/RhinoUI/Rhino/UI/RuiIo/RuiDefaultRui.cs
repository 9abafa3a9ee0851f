// Stand-in for the host's default toolbar file, as its public toolbar file API gives it: the loaded file of the default id,
// or, when none was loaded, an empty one held in memory.
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.RuiIo
{
  public static class RuiDefaultRui
  {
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
