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
