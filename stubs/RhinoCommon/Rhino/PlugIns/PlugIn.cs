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

    readonly List<Rhino.Commands.Command> m_commands = new List<Rhino.Commands.Command>();
    internal void AddCommand(Rhino.Commands.Command command) { if (!m_commands.Contains(command)) m_commands.Add(command); }
    /// <summary>The commands the host registered for this plug-in.</summary>
    public Rhino.Commands.Command[] GetCommands() { return m_commands.ToArray(); }

    PersistentSettings m_settings;
    /// <summary>The plug-in's settings, kept for the session.</summary>
    public PersistentSettings Settings => m_settings ?? (m_settings = new PersistentSettings());

    public virtual PlugInLoadTime LoadTime => PlugInLoadTime.WhenNeeded;
    /// <summary>The settings of one of this plug-in's commands.</summary>
    public PersistentSettings CommandSettings(string englishCommandName) { return Settings.AddChild(englishCommandName); }

    protected virtual LoadReturnCode OnLoad(ref string errorMessage) { return LoadReturnCode.Success; }
    protected virtual void OnShutdown() { }

    public static PlugIn Find(Guid pluginId)
    {
      return s_loaded.Find(p => p.Id == pluginId);
    }

    /// <summary>The plug-ins the host has loaded, in load order.</summary>
    internal static IEnumerable<PlugIn> Loaded => s_loaded;

    /// <summary>An object the plug-in offers to others (scripts, the host); none by default.</summary>
    public virtual object GetPlugInObject() { return null; }

    /// <summary>Called by the host when it loads the plug-in.</summary>
    internal LoadReturnCode Load(ref string errorMessage)
    {
      s_loaded.Add(this);
      return OnLoad(ref errorMessage);
    }

    internal void Shutdown() { OnShutdown(); }
  }
}
