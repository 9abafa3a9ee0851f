// Stand-in for the host's named layer states: each saves the layers' on/off, lock, colour, linetype
// and print settings (and the current layer) and restores the chosen ones; kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class NamedLayerStateTable
  {
    class Saved
    {
      public string Name; public Guid CurrentLayerId;
      public Dictionary<Guid, Layer> Layers = new Dictionary<Guid, Layer>();
    }
    readonly RhinoDoc m_doc;
    readonly List<Saved> m_states = new List<Saved>();
    internal NamedLayerStateTable(RhinoDoc doc) { m_doc = doc; }

    public int Count => m_states.Count;
    public string[] Names => m_states.Select(s => s.Name).ToArray();
    public int FindName(string name) { return m_states.FindIndex(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); }

    /// <summary>Saves the layers as they are now under the name (replacing a state of that name); returns its index.</summary>
    public int Save(string name, Guid viewportId)
    {
      if (string.IsNullOrEmpty(name)) return -1;
      var saved = new Saved { Name = name, CurrentLayerId = m_doc.Layers.CurrentLayer.Id };
      foreach (var layer in m_doc.Layers.Where(l => !l.IsDeleted))
      {
        var copy = new Layer();
        copy.CopyAttributesFrom(layer);
        if (viewportId != Guid.Empty) copy.IsVisible = layer.PerViewportIsVisible(viewportId);
        saved.Layers[layer.Id] = copy;
      }
      int index = FindName(name);
      if (index >= 0) m_states[index] = saved; else { m_states.Add(saved); index = m_states.Count - 1; }
      return index;
    }

    /// <summary>Puts the chosen properties of the saved layers back (per viewport when an id is given); false when no state has the name.</summary>
    public bool Restore(string name, RestoreLayerProperties properties, Guid viewportId)
    {
      int index = FindName(name);
      if (index < 0) return false;
      var saved = m_states[index];
      foreach (var layer in m_doc.Layers.Where(l => !l.IsDeleted).ToList())
      {
        if (!saved.Layers.TryGetValue(layer.Id, out var s)) continue;
        var next = new Layer();
        next.CopyAttributesFrom(layer);
        if ((properties & RestoreLayerProperties.Visible) != 0)
        {
          if (viewportId != Guid.Empty) layer.SetPerViewportVisible(viewportId, s.IsVisible);
          else next.IsVisible = s.IsVisible;
        }
        if ((properties & RestoreLayerProperties.Locked) != 0) next.IsLocked = s.IsLocked;
        if ((properties & RestoreLayerProperties.Color) != 0) next.Color = s.Color;
        if ((properties & RestoreLayerProperties.Linetype) != 0) next.LinetypeIndex = s.LinetypeIndex;
        if ((properties & RestoreLayerProperties.PrintColor) != 0) next.PlotColor = s.PlotColor;
        if ((properties & RestoreLayerProperties.PrintWidth) != 0) next.PlotWeight = s.PlotWeight;
        m_doc.Layers.Modify(next, layer.Index, true);
        if ((properties & RestoreLayerProperties.PrintColor) != 0) layer.PlotColor = s.PlotColor;
      }
      if ((properties & RestoreLayerProperties.Current) != 0)
      {
        var current = m_doc.Layers.FindId(saved.CurrentLayerId);
        if (current != null && !current.IsDeleted) m_doc.Layers.SetCurrentLayerIndex(current.Index, true);
      }
      return true;
    }

    public bool Delete(string name)
    {
      int index = FindName(name);
      if (index < 0) return false;
      m_states.RemoveAt(index);
      return true;
    }
  }
}
