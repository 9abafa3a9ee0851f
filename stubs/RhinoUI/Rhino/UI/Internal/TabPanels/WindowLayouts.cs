// Stand-in for the host's window layout store: the default layouts and the user's, by id.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Rhino.UI.Internal.TabPanels
{
  public static class WindowLayouts
  {
    public static Dictionary<Guid, WindowLayout> Defaults { get; } = new Dictionary<Guid, WindowLayout>();
    public static Dictionary<Guid, WindowLayout> Items { get; } = new Dictionary<Guid, WindowLayout>();

    /// <summary>The layout the main window has now (null until one is restored).</summary>
    public static WindowLayout Current { get; internal set; }

    /// <summary>The layout the host starts with: the first default layout, if there is one.</summary>
    public static WindowLayout Default => Defaults.Values.FirstOrDefault();

    /// <summary>The user's layout of the name, else the default one of the name (names compare without case), or null.</summary>
    public static WindowLayout FromName(string name)
    {
      return Items.Values.Concat(Defaults.Values).FirstOrDefault(l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>The arrangement the main window has now: the current layout's, or an empty one before any is restored.</summary>
    internal static string CurrentContent => Current?.Content ?? "<layout />";

    /// <summary>True when a default layout has the name (names compare without case).</summary>
    public static bool IsDefaultName(string name)
    {
      return Defaults.Values.Any(l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>True when a user or default layout has the name.</summary>
    public static bool NameInUse(string name) { return FromName(name) != null; }

    /// <summary>"Window Layout 1", "Window Layout 2"... the first not in use.</summary>
    public static string GetUniqueName() { return GetUniqueName("Window Layout"); }

    /// <summary>The name followed by the first number that makes it unused.</summary>
    public static string GetUniqueName(string name)
    {
      for (int i = 1; ; i++)
      {
        var candidate = name + " " + i;
        if (!NameInUse(candidate)) return candidate;
      }
    }

    /// <summary>A new user layout of the name holding the main window's arrangement now.</summary>
    public static WindowLayout Create(RhinoDoc doc, string name)
    {
      if (string.IsNullOrWhiteSpace(name)) return null;
      var layout = new WindowLayout(name, CurrentContent);
      Items[layout.Id] = layout;
      return layout;
    }

    /// <summary>
    /// Adds the layout file to the user's layouts under the file's name, in place of a user layout
    /// of the same name; null when the file cannot be read or holds nothing.
    /// </summary>
    public static WindowLayout Import(string filename, RhinoDoc doc)
    {
      string content;
      try { content = File.ReadAllText(filename); }
      catch (IOException) { return null; }
      catch (UnauthorizedAccessException) { return null; }
      if (string.IsNullOrWhiteSpace(content)) return null;
      var name = Path.GetFileNameWithoutExtension(filename);
      foreach (var old in Items.Values.Where(l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase)).ToList())
        Items.Remove(old.Id);
      var layout = new WindowLayout(name, content);
      Items[layout.Id] = layout;
      return layout;
    }
  }
}
