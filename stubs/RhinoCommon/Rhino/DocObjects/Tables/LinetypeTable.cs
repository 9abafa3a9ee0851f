// Stand-in for the host's linetype table, kept in memory; "Continuous" is index -1 and not stored.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class LinetypeTable : CommonComponentTable<Linetype>
  {
    internal LinetypeTable(RhinoDoc doc) : base(doc) { }

    internal override void OnChanged(int kind, int index, Linetype oldState, Linetype newState)
    {
      Document?.RaiseLinetypeTableEvent(new LinetypeTableEventArgs(Document, (LinetypeTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.LinePattern;
    public string ContinuousLinetypeName => "Continuous";
    /// <summary>The model space scale of all linetypes.</summary>
    public double LinetypeScale { get; set; } = 1.0;
    public int CurrentLinetypeIndex { get; set; } = -1;
    public Linetype CurrentLinetype => CurrentLinetypeIndex < 0 ? Linetype.Continuous : FindIndex(CurrentLinetypeIndex);
    public bool SetCurrentLinetypeIndex(int index, bool quiet)
    {
      if (index != -1 && (FindIndex(index) == null || FindIndex(index).IsDeleted)) return false;
      CurrentLinetypeIndex = index;
      return true;
    }

    public int Add(Linetype linetype) { return linetype == null ? -1 : AddComponent(linetype.Duplicate()); }
    public int Add(string name, IEnumerable<double> segmentLengths)
    {
      var l = new Linetype { Name = name };
      l.SetSegments(segmentLengths);
      return AddComponent(l);
    }
    /// <summary>The index of the live linetype with the name, or -1.</summary>
    public int Find(string name) { return FindName(name)?.Index ?? -1; }
    public int Find(string name, bool ignoreDeletedLinetypes)
    {
      var l = m_items.FirstOrDefault(x => (!ignoreDeletedLinetypes || !x.IsDeleted) && string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
      return l?.Index ?? -1;
    }
    public int Find(Guid id, bool ignoreDeletedLinetypes)
    {
      var l = m_items.FirstOrDefault(x => (!ignoreDeletedLinetypes || !x.IsDeleted) && x.Id == id);
      return l?.Index ?? -1;
    }
    public bool Modify(Linetype linetype, int index, bool quiet) { return linetype != null && ReplaceComponent(linetype.Duplicate(), index); }
    /// <summary>Deletes the linetypes it can and gives how many were deleted.</summary>
    public int Delete(IEnumerable<int> indices, bool quiet) { return indices.ToArray().Count(i => Delete(i, quiet)); }
    public override bool Delete(int index, bool quiet) { if (index == CurrentLinetypeIndex) return false; return base.Delete(index, quiet); }
    /// <summary>A linetype name not yet used in the table ("Linetype 01", "Linetype 02"...).</summary>
    public string GetUnusedLinetypeName()
    {
      for (int i = 1; ; i++) { var n = "Linetype " + i.ToString("00", System.Globalization.CultureInfo.InvariantCulture); if (FindName(n) == null) return n; }
    }
    /// <summary>Adds the program's default linetypes that the table lacks; one the user deleted stays deleted unless
    /// ignoreDeleted is true, which brings it back.</summary>
    public void LoadDefaultLinetypes(bool ignoreDeleted)
    {
      foreach (var lt in new[] { Linetype.Border, Linetype.Center, Linetype.DashDot, Linetype.Dashed, Linetype.Dots, Linetype.Hidden })
      {
        if (FindName(lt.Name) != null) continue;
        if (m_items.Any(x => x.IsDeleted && string.Equals(x.DeletedName ?? x.Name, lt.Name, StringComparison.OrdinalIgnoreCase)))
        {
          if (ignoreDeleted) Undelete(m_items.First(x => x.IsDeleted && string.Equals(x.DeletedName ?? x.Name, lt.Name, StringComparison.OrdinalIgnoreCase)).Index);
          continue;
        }
        AddComponent(lt);
      }
    }
    /// <summary>The linetype index an object uses, following its attributes to its layer.</summary>
    public int LinetypeIndexForObject(RhinoObject rhinoObject)
    {
      var a = rhinoObject?.Attributes;
      if (a == null) return -1;
      if (a.LinetypeSource == ObjectLinetypeSource.LinetypeFromObject) return a.LinetypeIndex;
      return Document?.Layers.FindIndex(a.LayerIndex)?.LinetypeIndex ?? -1;
    }
  }
}
