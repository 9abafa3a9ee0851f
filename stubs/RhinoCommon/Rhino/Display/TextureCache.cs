// Stand-in for the host's display texture cache: bitmaps kept under a name for display materials to draw
// with; each Set keeps a copy of the bitmap's pixels as they are then (the views draw nothing here).
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.Display
{
  public static class TextureCache
  {
    static readonly object s_lock = new object();
    static readonly Dictionary<string, Bitmap> s_entries = new Dictionary<string, Bitmap>(StringComparer.Ordinal);

    /// <summary>Keeps a copy of the bitmap under the name, replacing an earlier one; false without a name or bitmap.</summary>
    public static bool Set(string name, Bitmap bitmap)
    {
      if (string.IsNullOrEmpty(name) || bitmap == null) return false;
      var copy = new Bitmap(bitmap);
      lock (s_lock)
      {
        if (s_entries.TryGetValue(name, out var old)) old.Dispose();
        s_entries[name] = copy;
      }
      return true;
    }
    public static bool Contains(string name) { lock (s_lock) return name != null && s_entries.ContainsKey(name); }
    /// <summary>The pixel size of the bitmap kept under the name; empty when there is none.</summary>
    public static Size GetSize(string name) { lock (s_lock) return name != null && s_entries.TryGetValue(name, out var b) ? b.Size : Size.Empty; }
    /// <summary>A copy of the bitmap kept under the name, or null.</summary>
    public static Bitmap Get(string name) { lock (s_lock) return name != null && s_entries.TryGetValue(name, out var b) ? new Bitmap(b) : null; }
    /// <summary>Drops the bitmap kept under the name; false when there is none.</summary>
    public static bool Remove(string name)
    {
      lock (s_lock)
      {
        if (name == null || !s_entries.TryGetValue(name, out var b)) return false;
        b.Dispose();
        return s_entries.Remove(name);
      }
    }
  }
}
