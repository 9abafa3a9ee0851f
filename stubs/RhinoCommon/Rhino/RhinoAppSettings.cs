// Stand-in for the host's application settings store: string values kept in memory for the session.
using System.Collections.Generic;

namespace Rhino
{
  public static class RhinoAppSettings
  {
    static readonly Dictionary<string, string> s_values = new Dictionary<string, string>();

    public static string GetString(string name, string defaultValue)
    {
      lock (s_values) return s_values.TryGetValue(name, out var value) && value != null ? value : defaultValue;
    }

    /// <summary>Sets the value; null removes it.</summary>
    public static void SetString(string name, string value)
    {
      lock (s_values) { if (value == null) s_values.Remove(name); else s_values[name] = value; }
    }
  }
}
