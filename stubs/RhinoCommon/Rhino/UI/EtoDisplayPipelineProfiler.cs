// Stand-in for the host's profiler of Eto drawing through the display pipeline: while enabled it counts the Eto graphics the pipelines create, and reports the counts as JSON.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.UI
{
  public static class EtoDisplayPipelineProfiler
  {
    static readonly Dictionary<string, int> s_counts = new Dictionary<string, int>();

    public static bool Enabled { get; set; }
    public static bool HasData => s_counts.Count > 0;
    public static void Reset() { s_counts.Clear(); }

    internal static void Record(string call)
    {
      if (!Enabled) return;
      s_counts.TryGetValue(call, out int n);
      s_counts[call] = n + 1;
    }

    /// <summary>The counts by call, as a JSON object.</summary>
    public static string ReportJson()
    {
      var items = s_counts.OrderBy(kv => kv.Key).Select(kv => "\"" + kv.Key.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\": " + kv.Value);
      return "{ \"calls\": { " + string.Join(", ", items) + " } }";
    }
  }
}
