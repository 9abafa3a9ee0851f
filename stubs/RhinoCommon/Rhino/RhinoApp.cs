// Stand-in for the CAD host's application object: the command line is the console.
using System;
using System.Collections.Generic;

namespace Rhino
{
  public static class RhinoApp
  {
    static readonly Queue<string> s_typed = new Queue<string>();

    /// <summary>Where the host takes typed lines from when no item is queued.</summary>
    internal static Func<string> LineSource = Console.ReadLine;

    public static void Write(string message) { Console.Write(message); }
    public static void Write(string format, params object[] args) { Console.Write(format, args); }
    public static void WriteLine() { Console.WriteLine(); }
    public static void WriteLine(string message) { Console.WriteLine(message); }
    public static void WriteLine(string format, params object[] args) { Console.WriteLine(format, args); }

    /// <summary>Queues the items typed after a command name for its prompts.</summary>
    internal static void QueueItems(IEnumerable<string> items)
    {
      foreach (var item in items) s_typed.Enqueue(item);
    }

    internal static void ClearItems() { s_typed.Clear(); }

    /// <summary>The next typed item for a prompt, or null at the end of input.</summary>
    internal static string ReadItem()
    {
      while (s_typed.Count == 0)
      {
        var line = LineSource();
        if (line == null) return null;
        QueueItems(SplitItems(line));
        if (line.Trim().Length == 0) return string.Empty;
      }
      return s_typed.Dequeue();
    }

    /// <summary>Splits a typed line into items; double quotes keep spaces inside one item.</summary>
    internal static List<string> SplitItems(string line)
    {
      var items = new List<string>();
      var current = new System.Text.StringBuilder();
      bool quoted = false, any = false;
      foreach (char c in line)
      {
        if (c == '"') { quoted = !quoted; any = true; continue; }
        if (char.IsWhiteSpace(c) && !quoted)
        {
          if (any) items.Add(current.ToString());
          current.Clear(); any = false;
          continue;
        }
        current.Append(c); any = true;
      }
      if (any) items.Add(current.ToString());
      return items;
    }
  }
}
