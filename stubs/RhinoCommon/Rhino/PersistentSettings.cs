// Stand-in for the host's plug-in and command settings: kept in memory; a loaded plug-in's are read
// from its settings file and written back when the host exits (PlugIns.PlugInSettingsFile).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Rhino
{
  public class PersistentSettings
  {
    readonly Dictionary<string, object> m_values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, PersistentSettings> m_children = new Dictionary<string, PersistentSettings>(StringComparer.OrdinalIgnoreCase);

    public PersistentSettings() { }
    static readonly Dictionary<Guid, PersistentSettings> s_unloaded_plugins = new Dictionary<Guid, PersistentSettings>();
    /// <summary>The settings of the plug-in with the id: its own when loaded, else kept for the session.</summary>
    public static PersistentSettings FromPlugInId(Guid pluginId)
    {
      var plugin = PlugIns.PlugIn.Find(pluginId);
      if (plugin != null) return plugin.Settings;
      if (!s_unloaded_plugins.TryGetValue(pluginId, out var s)) s_unloaded_plugins[pluginId] = s = new PersistentSettings();
      return s;
    }
    /// <summary>The application's own settings.</summary>
    public static PersistentSettings RhinoAppSettings { get; } = NewAppSettings();
    /// <summary>The application's settings hold the package manager's section of its options.</summary>
    static PersistentSettings NewAppSettings()
    {
      // Under a root node, as the host keeps them with the plug-ins' settings.
      var settings = new PersistentSettings().AddChild("Application");
      settings.AddChild("Options").AddChild("PackageManager");
      return settings;
    }

    public PersistentSettings AddChild(string key)
    {
      if (!m_children.TryGetValue(key, out var child)) m_children[key] = child = new PersistentSettings { Parent = this };
      return child;
    }
    /// <summary>The settings these are a child of; null for a root.</summary>
    public PersistentSettings Parent { get; private set; }
    /// <summary>Writes the settings out; the stand-in keeps them in memory for the session, so there is no file to write.</summary>
    public void WriteSettingsHelper(bool shuttingDown, bool writeAll, bool force) { }
    readonly HashSet<string> m_hidden = new HashSet<string>();
    /// <summary>Keeps the setting out of the settings pages.</summary>
    public void HideSettingFromUserInterface(string key) { m_hidden.Add(key); }
    public bool IsSettingHiddenFromUserInterface(string key) { return m_hidden.Contains(key); }
    /// <summary>Whether the settings are left out of the options the user sees.</summary>
    public bool HiddenFromUserInterface { get; set; }
    public PersistentSettings GetChild(string key)
    {
      if (!m_children.TryGetValue(key, out var child)) throw new KeyNotFoundException(key);
      return child;
    }
    /// <summary>Set when the settings are being reset: they are not written back when the program ends.</summary>
    public bool ResettingDontWrite { get; set; }
    public bool TryGetChild(string key, out PersistentSettings value) { return m_children.TryGetValue(key, out value); }
    public bool DeleteChild(string key) { return m_children.Remove(key); }
    public ICollection<string> ChildKeys => m_children.Keys;
    public ICollection<string> Keys => m_values.Keys;
    /// <summary>The values by key, to read or remove directly.</summary>
    public IDictionary<string, object> Settings => m_values;
    public bool ContainsKey(string key) { return m_values.ContainsKey(key); }
    /// <summary>The type of the value kept under the key; false when none is kept.</summary>
    public bool TryGetSettingType(string key, out Type type)
    {
      type = m_values.TryGetValue(key, out var v) && v != null ? v.GetType() : null;
      return type != null;
    }
    /// <summary>The settings service of the platform's own settings store, read and written by section.</summary>
    public static PersistentSettingsService Service { get; } = new PersistentSettingsService();
    public void DeleteItem(string key) { m_values.Remove(key); }
    public void ClearChangedFlag() { }

    T Get<T>(string key, T defaultValue)
    {
      if (m_values.TryGetValue(key, out var v) || m_defaults.TryGetValue(key, out v))
      {
        if (v is T t) return t;
        try { return (T)Convert.ChangeType(v, typeof(T), CultureInfo.InvariantCulture); } catch { }
      }
      return defaultValue;
    }
    bool TryGet<T>(string key, out T value)
    {
      value = default(T);
      if (!m_values.TryGetValue(key, out var v)) return false;
      if (v is T t) { value = t; return true; }
      try { value = (T)Convert.ChangeType(v, typeof(T), CultureInfo.InvariantCulture); return true; } catch { return false; }
    }

    readonly Dictionary<string, object> m_defaults = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    /// <summary>The value a key has until one is set.</summary>
    public void SetDefault(string key, bool value) { m_defaults[key] = value; }
    public void SetDefault(string key, int value) { m_defaults[key] = value; }
    public void SetDefault(string key, double value) { m_defaults[key] = value; }
    public void SetDefault(string key, string value) { m_defaults[key] = value; }
    /// <summary>The default of a key as text (invariant culture); false when the key has none.</summary>
    public bool TryGetDefault(string key, out string value)
    {
      value = m_defaults.TryGetValue(key, out var v) ? Convert.ToString(v, CultureInfo.InvariantCulture) : null;
      return value != null;
    }
    public bool GetBool(string key) { return Get(key, false); }
    public bool GetBool(string key, bool defaultValue) { return Get(key, defaultValue); }
    public bool TryGetBool(string key, out bool value) { return TryGet(key, out value); }
    public void SetBool(string key, bool value) { m_values[key] = value; }
    public int GetInteger(string key) { return Get(key, 0); }
    public int GetInteger(string key, int defaultValue) { return Get(key, defaultValue); }
    public int GetInteger(string key, int defaultValue, int lowerBound, int upperBound)
    {
      int v = Get(key, defaultValue);
      return v < lowerBound || v > upperBound ? defaultValue : v;
    }
    /// <summary>The stored value, or the default when it lies beyond the bound (below it when the bound is the lower one).</summary>
    public int GetInteger(string key, int defaultValue, int bound, bool boundIsLower)
    {
      int v = Get(key, defaultValue);
      return (boundIsLower ? v < bound : v > bound) ? defaultValue : v;
    }
    public bool TryGetInteger(string key, out int value) { return TryGet(key, out value); }
    public void SetInteger(string key, int value) { m_values[key] = value; }
    public uint GetUnsignedInteger(string key, uint defaultValue) { return Get(key, defaultValue); }
    public void SetUnsignedInteger(string key, uint value) { m_values[key] = value; }
    public double GetDouble(string key) { return Get(key, 0.0); }
    public double GetDouble(string key, double defaultValue) { return Get(key, defaultValue); }
    public double GetDouble(string key, double defaultValue, double lowerBound, double upperBound)
    {
      double v = Get(key, defaultValue);
      return v < lowerBound || v > upperBound ? defaultValue : v;
    }
    public bool TryGetDouble(string key, out double value) { return TryGet(key, out value); }
    public void SetDouble(string key, double value) { m_values[key] = value; }
    public string GetString(string key) { return Get<string>(key, null); }
    public string GetString(string key, string defaultValue) { return Get(key, defaultValue); }
    public bool TryGetString(string key, out string value) { return TryGet(key, out value); }
    public void SetString(string key, string value) { m_values[key] = value; }
    public string[] GetStringList(string key) { return Get<string[]>(key, null); }
    public string[] GetStringList(string key, string[] defaultValue) { return Get(key, defaultValue); }
    public bool TryGetStringList(string key, out string[] value) { return TryGet(key, out value); }
    public void SetStringList(string key, string[] value) { m_values[key] = value; }
    public System.Drawing.Color GetColor(string key, System.Drawing.Color defaultValue) { return Get(key, defaultValue); }
    public bool TryGetColor(string key, out System.Drawing.Color value) { return TryGet(key, out value); }
    public void SetColor(string key, System.Drawing.Color value) { m_values[key] = value; }
    public Guid GetGuid(string key, Guid defaultValue) { return Get(key, defaultValue); }
    public bool TryGetGuid(string key, out Guid value) { return TryGet(key, out value); }
    public void SetGuid(string key, Guid value) { m_values[key] = value; }
    public DateTime GetDate(string key, DateTime defaultValue) { return Get(key, defaultValue); }
    public void SetDate(string key, DateTime value) { m_values[key] = value; }
    public System.Drawing.Point GetPoint(string key, System.Drawing.Point defaultValue) { return Get(key, defaultValue); }
    public void SetPoint(string key, System.Drawing.Point value) { m_values[key] = value; }
    public System.Drawing.Size GetSize(string key, System.Drawing.Size defaultValue) { return Get(key, defaultValue); }
    public void SetSize(string key, System.Drawing.Size value) { m_values[key] = value; }
    public Geometry.Point3d GetPoint3d(string key, Geometry.Point3d defaultValue) { return Get(key, defaultValue); }
    public void SetPoint3d(string key, Geometry.Point3d value) { m_values[key] = value; }
    public T GetEnumValue<T>(T defaultValue) where T : struct, IConvertible { return GetEnumValue(typeof(T).Name, defaultValue); }
    public T GetEnumValue<T>(string key, T defaultValue) where T : struct, IConvertible
    {
      if (m_values.TryGetValue(key, out var v) && v is T t) return t;
      if (v is string s && Enum.TryParse(s, out T parsed)) return parsed;
      return defaultValue;
    }
    public bool TryGetEnumValue<T>(string key, out T value) where T : struct, IConvertible
    {
      value = default(T);
      if (!m_values.TryGetValue(key, out var v)) return false;
      if (v is T t) { value = t; return true; }
      return v is string s && Enum.TryParse(s, out value);
    }
    public void SetEnumValue<T>(T value) where T : struct, IConvertible { SetEnumValue(typeof(T).Name, value); }
    public void SetEnumValue<T>(string key, T value) where T : struct, IConvertible { m_values[key] = value; }
  }
}
