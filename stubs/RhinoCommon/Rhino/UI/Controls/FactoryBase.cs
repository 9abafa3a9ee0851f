// Stand-in for the host's registry of plug-ins that provide UI control factories.
using System.Collections.Generic;

namespace Rhino.UI.Controls
{
  public static class FactoryBase
  {
    static readonly List<PlugIns.PlugIn> s_plugins = new List<PlugIns.PlugIn>();
    public static void Register(PlugIns.PlugIn plugIn) { if (plugIn != null && !s_plugins.Contains(plugIn)) s_plugins.Add(plugIn); }
    public static bool IsRegistered(PlugIns.PlugIn plugIn) { return s_plugins.Contains(plugIn); }
  }
}
