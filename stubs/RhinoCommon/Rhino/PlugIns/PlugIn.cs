// Stand-in for the CAD host's plug-in base: the host creates each subclass once and loads it.
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Rhino.PlugIns
{
  public abstract class PlugIn
  {
    static readonly List<PlugIn> s_loaded = new List<PlugIn>();

    public Guid Id
    {
      get
      {
        var attr = GetType().Assembly.GetCustomAttribute<System.Runtime.InteropServices.GuidAttribute>();
        return attr == null ? Guid.Empty : new Guid(attr.Value);
      }
    }

    public string Name { get { return GetType().Assembly.GetName().Name; } }
    public string Version { get { return GetType().Assembly.GetName().Version.ToString(); } }
    public Assembly Assembly { get { return GetType().Assembly; } }

    protected virtual LoadReturnCode OnLoad(ref string errorMessage) { return LoadReturnCode.Success; }
    protected virtual void OnShutdown() { }

    public static PlugIn Find(Guid pluginId)
    {
      return s_loaded.Find(p => p.Id == pluginId);
    }

    /// <summary>Called by the host when it loads the plug-in.</summary>
    internal LoadReturnCode Load(ref string errorMessage)
    {
      s_loaded.Add(this);
      return OnLoad(ref errorMessage);
    }

    internal void Shutdown() { OnShutdown(); }
  }
}
