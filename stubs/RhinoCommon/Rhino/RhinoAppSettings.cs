// Stand-in for the host's application settings store: string values kept in memory for the session.
using System.Collections.Generic;

namespace Rhino
{
  public static class RhinoAppSettings
  {
    static readonly Dictionary<string, string> s_values = new Dictionary<string, string>();

    static readonly PersistentSettings s_root = PersistentSettings.RhinoAppSettings;
    public static PersistentSettings AddChild(string key) { return s_root.AddChild(key); }
    public static bool ContainsKey(string key) { return s_root.ContainsKey(key); }
    public static bool GetBool(string key, bool defaultValue) { return s_root.GetBool(key, defaultValue); }
    public static bool TryGetBool(string key, out bool value) { return s_root.TryGetBool(key, out value); }
    public static void SetBool(string key, bool value) { s_root.SetBool(key, value); }
    public static int GetInteger(string key, int defaultValue) { return s_root.GetInteger(key, defaultValue); }
    public static void SetInteger(string key, int value) { s_root.SetInteger(key, value); }
    public static double GetDouble(string key, double defaultValue) { return s_root.GetDouble(key, defaultValue); }
    public static void SetDouble(string key, double value) { s_root.SetDouble(key, value); }
    public static uint GetUnsignedInteger(string key, uint defaultValue) { return s_root.GetUnsignedInteger(key, defaultValue); }
    /// <summary>
    /// Empty in this stub, so the key is ignored; the host instead hides the setting from its
    /// settings user interface.
    /// </summary>
    public static void HideSettingFromUserInterface(string key) { }
    public static string GetString(string name, string defaultValue)
    {
      // Strings live in s_values, apart from s_root, so ContainsKey does not see them.
      lock (s_values) return s_values.TryGetValue(name, out var value) && value != null ? value : defaultValue;
    }

    /// <summary>Sets the value; null removes it.</summary>
    public static void SetString(string name, string value)
    {
      lock (s_values) { if (value == null) s_values.Remove(name); else s_values[name] = value; }
    }
  }
}
