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

    /// <summary>The plug-in whose commands the host is making: a command made meanwhile is the plug-in's from its constructor on.</summary>
    internal static PlugIn MakingCommands;

    PersistentSettings m_settings;
    /// <summary>The plug-in's settings: read from its settings file when first asked for (its commands may ask as the host makes them), written back when the host exits.</summary>
    public PersistentSettings Settings
    {
      get
      {
        if (m_settings == null) PlugInSettingsFile.Read(this, m_settings = new PersistentSettings());
        return m_settings;
      }
    }

    public virtual PlugInLoadTime LoadTime => PlugInLoadTime.WhenNeeded;
    /// <summary>The settings of one of this plug-in's commands.</summary>
    PersistentSettings m_window_position_settings;
    /// <summary>Where the plug-in's windows were last placed (a child a window), kept apart from its other settings.</summary>
    public PersistentSettings WindowPositionSettings => m_window_position_settings ?? (m_window_position_settings = new PersistentSettings());
    public PersistentSettings CommandSettings(string englishCommandName) { return Settings.AddChild(englishCommandName); }

    protected virtual LoadReturnCode OnLoad(ref string errorMessage) { return LoadReturnCode.Success; }

    /// <summary>Called by the host before it registers the plug-in's commands.</summary>
    protected virtual void CreateCommands() { }
    internal void RunCreateCommands() { CreateCommands(); }
    protected virtual void OptionsDialogPages(List<UI.OptionsDialogPage> pages) { }
    protected virtual void DocumentPropertiesDialogPages(RhinoDoc doc, List<UI.OptionsDialogPage> pages) { }
    protected virtual void ObjectPropertiesPages(UI.ObjectPropertiesPageCollection collection) { }
    protected virtual bool ShouldCallWriteDocument(FileIO.FileWriteOptions options) { return false; }
    protected virtual void WriteDocument(RhinoDoc doc, FileIO.BinaryArchiveWriter archive, FileIO.FileWriteOptions options) { }
    protected virtual void ReadDocument(RhinoDoc doc, FileIO.BinaryArchiveReader archive, FileIO.FileReadOptions options) { }

    /// <summary>The pages the plug-in adds to the Options dialog.</summary>
    public List<UI.OptionsDialogPage> GetOptionsDialogPages() { var pages = new List<UI.OptionsDialogPage>(); OptionsDialogPages(pages); return pages; }
    /// <summary>The pages the plug-in adds to a document's Properties dialog.</summary>
    public List<UI.OptionsDialogPage> GetDocumentPropertiesDialogPages(RhinoDoc doc) { var pages = new List<UI.OptionsDialogPage>(); DocumentPropertiesDialogPages(doc, pages); return pages; }
    /// <summary>The pages the plug-in adds to the Properties panel.</summary>
    public List<UI.ObjectPropertiesPage> GetObjectPropertiesPages() { var c = new UI.ObjectPropertiesPageCollection(); ObjectPropertiesPages(c); return c.m_pages; }
    /// <summary>The plug-in's document data as the host would save it with the file, or null when it has none.</summary>
    public byte[] SaveDocumentData(RhinoDoc doc, FileIO.FileWriteOptions options)
    {
      if (!ShouldCallWriteDocument(options)) return null;
      using (var stream = new System.IO.MemoryStream())
      {
        WriteDocument(doc, new FileIO.BinaryArchiveWriter(stream), options);
        return stream.ToArray();
      }
    }
    /// <summary>Reads the plug-in's document data back, as the host does when it opens a file.</summary>
    public void LoadDocumentData(RhinoDoc doc, byte[] data, FileIO.FileReadOptions options)
    {
      using (var stream = new System.IO.MemoryStream(data))
        ReadDocument(doc, new FileIO.BinaryArchiveReader(stream), options ?? new FileIO.FileReadOptions());
    }
    /// <summary>
    /// Hands a plug-in's document data from a file to the loaded plug-in with the id, as the host does
    /// when it opens a file; data of a plug-in that is not loaded raises RhinoDoc.UnknownPlugInData.
    /// False when no loaded plug-in read it.
    /// </summary>
    public static bool LoadPlugInDocumentData(RhinoDoc doc, Guid pluginId, byte[] data, FileIO.FileReadOptions options)
    {
      var p = Find(pluginId);
      if (p == null)
      {
        doc?.RaiseUnknownPlugInData(pluginId);
        return false;
      }
      p.LoadDocumentData(doc, data, options);
      return true;
    }
    protected virtual void OnShutdown() { }

    /// <summary>The installed plug-ins (id and name): here, the ones the host has loaded.</summary>
    public static Dictionary<Guid, string> GetInstalledPlugIns()
    {
      var d = new Dictionary<Guid, string>();
      foreach (var p in s_loaded) d[p.Id] = p.Name;
      return d;
    }
    /// <summary>The installed plug-ins: the loaded ones and the export plug-ins shipped with the host (its own file writers).</summary>
    public static Dictionary<Guid, string> GetInstalledPlugIns(bool showHidden)
    {
      var d = GetInstalledPlugIns();
      foreach (var w in HostFileWriters.All) d[w.Id] = w.Name;
      return d;
    }
    public static int InstalledPlugInCount => s_loaded.Count;
    public static PlugInInfo GetPlugInInfo(Guid pluginId)
    {
      var p = Find(pluginId);
      if (p == null && HostFileWriters.TryFind(pluginId, out var writer)) return new PlugInInfo(writer.Id, writer.Name, writer.Extensions);
      return p == null ? null : new PlugInInfo(p);
    }
    /// <summary>Plug-ins are loaded by the host at start; true when the one with the id is loaded.</summary>
    public static bool LoadPlugIn(Guid pluginId) { return Find(pluginId) != null; }
    /// <summary>True, with its id, when the plug-in file is one the host loaded at start.</summary>
    public static LoadPlugInResult LoadPlugIn(string path, out Guid plugInId)
    {
      var p = s_loaded.Find(x => !string.IsNullOrEmpty(path) && string.Equals(System.IO.Path.GetFullPath(x.GetType().Assembly.Location), System.IO.Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase));
      plugInId = p?.Id ?? Guid.Empty;
      return p != null ? LoadPlugInResult.SuccessAlreadyLoaded : LoadPlugInResult.ErrorUnknown;
    }
    /// <summary>True when the plug-in with the id is loaded (the host loads all at start).</summary>
    public static bool LoadPlugIn(Guid pluginId, bool loadQuietly, bool forceLoad) { return Find(pluginId) != null; }

    static readonly HashSet<Guid> s_load_protected = new HashSet<Guid>();
    /// <summary>Whether the host asks before loading a plug-in set not to load.</summary>
    public static bool AskOnLoadProtection { get; set; }
    /// <summary>Sets whether the plug-in may load (false: it is set not to load at the next start).</summary>
    public static void SetLoadProtection(Guid pluginId, bool loadEnabled)
    {
      if (loadEnabled) s_load_protected.Remove(pluginId); else s_load_protected.Add(pluginId);
    }
    /// <summary>True when the plug-in is known; loadProtected tells whether it is set not to load.</summary>
    public static bool GetLoadProtection(Guid pluginId, out bool loadProtected)
    {
      loadProtected = s_load_protected.Contains(pluginId);
      return GetPlugInInfo(pluginId) != null;
    }
    /// <summary>True when the plug-in is installed; loaded tells whether it is loaded, loadProtected whether it is set not to load.</summary>
    public static bool PlugInExists(Guid id, out bool loaded, out bool loadProtected)
    {
      loaded = Find(id) != null;
      loadProtected = s_load_protected.Contains(id);
      return GetPlugInInfo(id) != null;
    }
    /// <summary>The names of the installed plug-ins.</summary>
    public static string[] GetInstalledPlugInNames() { return new List<string>(GetInstalledPlugIns(true).Values).ToArray(); }
    /// <summary>The names of the installed plug-ins of the kinds given; disabled ones only when asked.</summary>
    public static string[] GetInstalledPlugInNames(PlugInType typeFilter, bool loaded, bool unloaded)
    {
      var names = new List<string>();
      foreach (var kv in GetInstalledPlugIns(true))
      {
        var info = GetPlugInInfo(kv.Key);
        if ((info.PlugInType & typeFilter) == 0) continue;
        bool isLoaded = Find(kv.Key) != null || info.IsLoaded;
        if (isLoaded ? loaded : unloaded) names.Add(kv.Value);
      }
      return names.ToArray();
    }
    /// <summary>The id of the installed plug-in with the name, or Guid.Empty.</summary>
    public static Guid IdFromName(string pluginName)
    {
      foreach (var kv in GetInstalledPlugIns(true)) if (kv.Value == pluginName) return kv.Key;
      return Guid.Empty;
    }
    /// <summary>The English names of the commands of the plug-in with the id.</summary>
    public static string[] GetEnglishCommandNames(Guid pluginId)
    {
      var info = GetPlugInInfo(pluginId);
      return info == null ? new string[0] : info.CommandNames;
    }
    public static PersistentSettings GetPluginSettings(Guid plugInId, bool load) { return plugInId == RhinoApp.CurrentRhinoId ? PersistentSettings.RhinoAppSettings : PersistentSettings.FromPlugInId(plugInId); }
    public static PersistentSettings GetPluginSettings(Guid plugInId, bool load, bool create) { return GetPluginSettings(plugInId, load); }
    /// <summary>The loaded plug-in that the assembly holds; null when none is loaded from it.</summary>
    public static PlugIn Find(System.Reflection.Assembly pluginAssembly) { return s_loaded.Find(p => p.GetType().Assembly == pluginAssembly); }
    public static PlugIn Find(Guid pluginId)
    {
      return s_loaded.Find(p => p.Id == pluginId);
    }
    /// <summary>The file of a loaded plug-in, or null when none has the id.</summary>
    public static string PathFromId(Guid pluginId)
    {
      var p = Find(pluginId);
      return p == null ? null : p.Assembly.Location;
    }
    /// <summary>The id of the loaded plug-in whose file is at the path, or Guid.Empty.</summary>
    public static Guid IdFromPath(string pluginPath)
    {
      if (string.IsNullOrEmpty(pluginPath)) return Guid.Empty;
      var full = System.IO.Path.GetFullPath(pluginPath);
      var p = s_loaded.Find(x => string.Equals(System.IO.Path.GetFullPath(x.Assembly.Location), full, StringComparison.OrdinalIgnoreCase));
      return p == null ? Guid.Empty : p.Id;
    }
    /// <summary>
    /// Whether an add-on assembly can load next to the node editor assembly: every reference it makes
    /// to that assembly must ask for a version no newer than the one present.
    /// </summary>
    public static bool CheckGrasshopperAssemblyCompatibility(string assemblyPath, string grasshopperPath, out string detail)
    {
      detail = string.Empty;
      try
      {
        var gh = AssemblyName.GetAssemblyName(grasshopperPath);
        foreach (var r in Assembly.ReflectionOnlyLoadFrom(assemblyPath).GetReferencedAssemblies())
        {
          if (r.Name != gh.Name) continue;
          if (r.Version > gh.Version) { detail = string.Format("built against {0} {1}, {2} is present", gh.Name, r.Version, gh.Version); return false; }
        }
        return true;
      }
      catch (Exception ex) { detail = ex.Message; return false; }
    }

    /// <summary>
    /// The copy of a plug-in file built for the running framework, where the file sits in a folder
    /// per framework (net48, net7.0...) beside its siblings; any other file is its own copy.
    /// </summary>
    internal static string GetMultiTargetPath(string path)
    {
      var dir = System.IO.Path.GetDirectoryName(path);
      var name = System.IO.Path.GetFileName(dir);
      if (string.IsNullOrEmpty(name) || !name.StartsWith("net", StringComparison.OrdinalIgnoreCase)) return path;
      var own = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(dir), "net48", System.IO.Path.GetFileName(path));
      return System.IO.File.Exists(own) ? own : path;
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

    /// <summary>Called by the host when it exits: the plug-in's shutdown, then its settings are written (unless being reset).</summary>
    internal void Shutdown()
    {
      OnShutdown();
      if (m_settings != null && !m_settings.ResettingDontWrite) PlugInSettingsFile.Write(this, m_settings);
    }
  }
}
