// Stand-in for the host's hatch pattern table, kept in memory; a new document has the default patterns.
using System;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class HatchPatternTable : CommonComponentTable<HatchPattern>
  {
    internal HatchPatternTable(RhinoDoc doc) : base(doc)
    {
      AddComponent(HatchPattern.Defaults.Solid);
      AddComponent(HatchPattern.Defaults.Hatch1);
      AddComponent(HatchPattern.Defaults.Hatch2);
      AddComponent(HatchPattern.Defaults.Hatch3);
      AddComponent(HatchPattern.Defaults.HatchDash);
      AddComponent(HatchPattern.Defaults.Grid);
      AddComponent(HatchPattern.Defaults.Grid60);
      AddComponent(HatchPattern.Defaults.Plus);
      AddComponent(HatchPattern.Defaults.Squares);
    }

    internal override void OnChanged(int kind, int index, HatchPattern oldState, HatchPattern newState)
    {
      Document?.RaiseHatchPatternTableEvent(new HatchPatternTableEventArgs(Document, (HatchPatternTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.HatchPattern;
    public int CurrentHatchPatternIndex { get; set; }
    public bool Delete(HatchPattern pattern, bool quiet) { return pattern != null && Delete(pattern.Index, quiet); }
    /// <summary>Adds the patterns every document starts with that the table lacks; a deleted one comes back only when
    /// restoreDeleted is true.</summary>
    public void LoadDefaultHatchPatterns(bool restoreDeleted)
    {
      foreach (var p in new[] { HatchPattern.Defaults.Solid, HatchPattern.Defaults.Hatch1, HatchPattern.Defaults.Hatch2, HatchPattern.Defaults.Hatch3, HatchPattern.Defaults.HatchDash, HatchPattern.Defaults.Grid, HatchPattern.Defaults.Grid60, HatchPattern.Defaults.Plus, HatchPattern.Defaults.Squares })
      {
        if (FindName(p.Name) != null) continue;
        var deleted = m_items.FirstOrDefault(x => x.IsDeleted && string.Equals(x.DeletedName ?? x.Name, p.Name, StringComparison.OrdinalIgnoreCase));
        if (deleted != null) { if (restoreDeleted) Undelete(deleted.Index); continue; }
        AddComponent(p);
      }
    }
    public int Add(HatchPattern pattern) { return pattern == null ? -1 : AddComponent(pattern.Duplicate()); }
    public int Find(string name) { return Find(name, true); }
    public int Find(string name, bool ignoreDeleted)
    {
      var h = m_items.FirstOrDefault(x => (!ignoreDeleted || !x.IsDeleted) && string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
      return h?.Index ?? -1;
    }
    /// <summary>
    /// The quiet argument is ignored in this stub, so a failed change returns false with no
    /// message. In RhinoCommon, passing false lets the host show an information message box when
    /// something goes wrong.
    /// </summary>
    public bool Modify(HatchPattern pattern, int hatchPatternIndex, bool quiet) { return pattern != null && ReplaceComponent(pattern.Duplicate(), hatchPatternIndex); }
    /// <summary>Deletes the hatch patterns it can and gives how many were deleted.</summary>
    public int Delete(System.Collections.Generic.IEnumerable<int> indices, bool quiet) { return System.Linq.Enumerable.Count(System.Linq.Enumerable.ToArray(indices), i => Delete(i, quiet)); }
  }
}
