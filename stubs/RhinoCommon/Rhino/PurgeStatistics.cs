// Stand-in for the host's purge and its account: the unused items of the chosen tables are deleted
// (one pass: what a deleted item was keeping in use goes in the next purge) and counted per table.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;

namespace Rhino
{
  public class PurgeStatistics
  {
    readonly Dictionary<PurgeFilter, int> m_counts = new Dictionary<PurgeFilter, int>();
    PurgeStatistics() { }

    /// <summary>Items of the one table the filter names that the purge deleted.</summary>
    public int PurgedCount(PurgeFilter filter) { return m_counts.TryGetValue(filter, out var n) ? n : 0; }
    public int TotalPurgedCount => m_counts.Values.Sum();

    internal static PurgeStatistics Run(RhinoDoc doc, PurgeFilter filter)
    {
      var stats = new PurgeStatistics();
      var objects = doc.Objects.ToList();
      var layers = doc.Layers.Where(l => !l.IsDeleted).ToList();
      Func<PurgeFilter, bool> on = f => (filter & f) == f && f != PurgeFilter.None;

      if (on(PurgeFilter.Layers))
      {
        // A layer with objects or sub-layers, or the current layer, is in use.
        var unused = layers.Where(l => l.Index != doc.Layers.CurrentLayerIndex
          && !objects.Any(o => o.Attributes.LayerIndex == l.Index)
          && !layers.Any(c => c.ParentLayerId == l.Id)).ToList();
        stats.m_counts[PurgeFilter.Layers] = unused.Count(l => doc.Layers.Delete(l.Index, true));
      }
      if (on(PurgeFilter.Groups))
      {
        var used = new HashSet<int>(objects.SelectMany(o => o.Attributes.GetGroupList() ?? new int[0]));
        stats.m_counts[PurgeFilter.Groups] = doc.Groups.ToList().Where(g => !used.Contains(g.Index)).Count(g => doc.Groups.Delete(g.Index, true));
      }
      if (on(PurgeFilter.Linetypes))
      {
        var used = new HashSet<int>(objects.Select(o => o.Attributes.LinetypeIndex).Concat(layers.Select(l => l.LinetypeIndex)));
        stats.m_counts[PurgeFilter.Linetypes] = doc.Linetypes.ToList().Where(t => !used.Contains(t.Index) && t.Index != doc.Linetypes.CurrentLinetypeIndex).Count(t => doc.Linetypes.Delete(t.Index, true));
      }
      if (on(PurgeFilter.Dimstyles))
      {
        var used = new HashSet<Guid>(objects.Select(o => o.Geometry).OfType<Geometry.AnnotationBase>().Select(a => a.DimensionStyleId));
        stats.m_counts[PurgeFilter.Dimstyles] = doc.DimStyles.ToList().Where(d => d.Index != doc.DimStyles.CurrentIndex && !used.Contains(d.Id)).Count(d => doc.DimStyles.Delete(d.Index, true));
      }
      if (on(PurgeFilter.Hatches))
      {
        var used = new HashSet<int>(objects.Select(o => o.Geometry).OfType<Geometry.Hatch>().Select(h => h.PatternIndex));
        stats.m_counts[PurgeFilter.Hatches] = doc.HatchPatterns.ToList().Where(p => !used.Contains(p.Index) && p.Index != doc.HatchPatterns.CurrentHatchPatternIndex).Count(p => doc.HatchPatterns.Delete(p.Index, true));
      }
      if (on(PurgeFilter.BlockDefinitions))
        stats.m_counts[PurgeFilter.BlockDefinitions] = doc.InstanceDefinitions.ToList().Where(d => d.UseCount() == 0).Count(d => doc.InstanceDefinitions.Delete(d.Index, false, true));
      if (on(PurgeFilter.Materials))
      {
        // Legacy materials used by objects or layers, and render materials a kept material shows.
        var used = new HashSet<int>(objects.Select(o => o.Attributes.MaterialIndex).Concat(layers.Select(l => l.RenderMaterialIndex)));
        int n = doc.Materials.ToList().Where(m => !used.Contains(m.Index) && m.Index != doc.Materials.CurrentMaterialIndex).Count(m => doc.Materials.Delete(m.Index, true));
        var shown = new HashSet<Guid>(doc.Materials.Select(m => m.RenderMaterialInstanceId));
        n += doc.RenderMaterials.ToList().Where(r => !shown.Contains(r.Id)).Count(r => doc.RenderMaterials.Remove(r));
        stats.m_counts[PurgeFilter.Materials] = n;
      }
      return stats;
    }
  }
}
