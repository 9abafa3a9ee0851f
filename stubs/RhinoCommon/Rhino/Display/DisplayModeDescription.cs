// Stand-in for the host's display modes: a list of named modes kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Display
{
  /// <summary>
  /// Keeps the modes in one static list shared by all callers. Each add gives the new mode a fresh
  /// random id, and lookups return the stored objects themselves.
  /// </summary>
  public class DisplayModeDescription : IDisposable
  {
    public static Guid WireframeId => new Guid("1e8dfe2c-e6ed-4e8d-9f4c-b7f5ca9c7e0b");
    public static Guid ShadedId => new Guid("8bc1d3c7-3b1a-4b3e-9c2d-0e5c7f0a7bd1");
    public static Guid RenderedId => new Guid("c9a3ce1d-30ee-4d37-a6a9-7d1e1c8c19b4");
    public static Guid GhostedId => new Guid("dc5b7b24-4f32-4b39-9c39-5b2ae7f3b4a0");
    public static Guid XRayId => new Guid("b5c19d5d-0aee-4e8c-9e35-1e0b8e1b6c3f");
    public static Guid TechId => new Guid("a9e6b6f0-2a40-4bf4-9f0d-7b4c9b6e55d1");
    public static Guid ArtisticId => new Guid("3f7b1a6d-6c3b-4a8f-8d3e-c1b5e8f1a2d4");
    public static Guid PenId => new Guid("5e1c9b2a-7d4f-4c3e-9a1b-2f8d6c4e0b7a");
    public static Guid AmbientOcclusionId => new Guid("0f2e4c6a-8b1d-4e3f-a5c7-9d1b3f5e7a9c");
    public static Guid RaytracedId => new Guid("69e0c7a5-1c6a-46c8-b98b-8779686cd181");

    static readonly List<DisplayModeDescription> s_modes = new List<DisplayModeDescription>
    {
      new DisplayModeDescription(WireframeId, "Wireframe", false), new DisplayModeDescription(ShadedId, "Shaded", true),
      new DisplayModeDescription(RenderedId, "Rendered", true), new DisplayModeDescription(GhostedId, "Ghosted", true),
      new DisplayModeDescription(XRayId, "X-Ray", true), new DisplayModeDescription(TechId, "Technical", true),
      new DisplayModeDescription(ArtisticId, "Artistic", true), new DisplayModeDescription(PenId, "Pen", true),
      new DisplayModeDescription(AmbientOcclusionId, "Ambient Occlusion", true), new DisplayModeDescription(RaytracedId, "Raytraced", true),
    };

    DisplayModeDescription(Guid id, string name, bool shaded)
    {
      Id = id;
      DisplayAttributes = new DisplayPipelineAttributes { EnglishName = name, ShadingEnabled = shaded };
    }

    public Guid Id { get; private set; }
    public string EnglishName { get { return DisplayAttributes.EnglishName; } set { DisplayAttributes.EnglishName = value; } }
    public string LocalName => DisplayAttributes.LocalName;
    public DisplayPipelineAttributes DisplayAttributes { get; private set; }
    public bool InMenu { get; set; } = true;
    /// <summary>True for the technical family of modes (Technical, Artistic, Pen).</summary>
    public bool IsTechnical => Id == TechId || Id == ArtisticId || Id == PenId;
    public bool AllowObjectAssignment { get; set; } = true;
    public bool SupportsShading => DisplayAttributes.ShadingEnabled;
    public void Dispose() { }
    public override string ToString() { return EnglishName; }

    public static DisplayModeDescription[] GetDisplayModes() { return s_modes.ToArray(); }
    public static DisplayModeDescription GetDisplayMode(Guid id) { return s_modes.FirstOrDefault(m => m.Id == id); }
    public static DisplayModeDescription FindByName(string englishName)
    {
      return s_modes.FirstOrDefault(m => string.Equals(m.EnglishName, englishName, StringComparison.OrdinalIgnoreCase));
    }
    public static Guid AddDisplayMode(DisplayModeDescription displayMode)
    {
      if (displayMode == null) return Guid.Empty;
      var copy = new DisplayModeDescription(Guid.NewGuid(), displayMode.EnglishName, displayMode.SupportsShading);
      s_modes.Add(copy);
      return copy.Id;
    }
    public static Guid AddDisplayMode(string name)
    {
      if (string.IsNullOrEmpty(name) || FindByName(name) != null) return Guid.Empty;
      var mode = new DisplayModeDescription(Guid.NewGuid(), name, false);
      s_modes.Add(mode);
      return mode.Id;
    }
    public static Guid CopyDisplayMode(Guid id, string name)
    {
      var source = GetDisplayMode(id);
      if (source == null || string.IsNullOrEmpty(name)) return Guid.Empty;
      var mode = new DisplayModeDescription(Guid.NewGuid(), name, source.SupportsShading);
      s_modes.Add(mode);
      return mode.Id;
    }
    /// <summary>
    /// Stores nothing: it only reports whether the id is in the list. In the host, this call writes
    /// the changed settings back.
    /// </summary>
    public static bool UpdateDisplayMode(DisplayModeDescription displayMode) { return displayMode != null && GetDisplayMode(displayMode.Id) != null; }
    public static bool DeleteDiplayMode(Guid id) { return s_modes.RemoveAll(m => m.Id == id) > 0; }
    /// <summary>
    /// Adds the display mode a display mode file holds (a "[DisplayMode\id]" section with its
    /// "Name="); the new mode's id, or Guid.Empty when the file holds none.
    /// </summary>
    public static Guid ImportFromFile(string filename, bool showUi)
    {
      string[] lines;
      try { lines = System.IO.File.ReadAllLines(filename); }
      catch (Exception e) when (e is System.IO.IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException) { return Guid.Empty; }
      bool inMode = false;
      foreach (var raw in lines)
      {
        var line = raw.Trim();
        if (line.StartsWith("[")) { inMode = line.StartsWith("[DisplayMode\\", StringComparison.OrdinalIgnoreCase); continue; }
        if (inMode && line.StartsWith("Name=", StringComparison.OrdinalIgnoreCase))
          return AddDisplayMode(line.Substring(5));
      }
      return Guid.Empty;
    }
  }
}
