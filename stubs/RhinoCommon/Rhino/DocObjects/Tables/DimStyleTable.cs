// Stand-in for the host's annotation style table, kept in memory; a new document has a "Default" style.
using System;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class DimStyleTable : CommonComponentTable<DimensionStyle>
  {
    internal DimStyleTable(RhinoDoc doc) : base(doc) { AddComponent(new DimensionStyle { Name = "Default" }); }

    internal override void OnChanged(int kind, int index, DimensionStyle oldState, DimensionStyle newState)
    {
      Document?.RaiseDimStyleTableEvent(new DimStyleTableEventArgs(Document, (DimStyleTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.DimStyle;
    public int CurrentIndex { get; private set; }
    /// <summary>The host's built-in styles (not in the table): the default style and the geometric tolerance root style, in the host's symbol font.</summary>
    public DimensionStyle[] BuiltInStyles => new[] { new DimensionStyle { Name = "Default" }, new DimensionStyle { Name = "Geometric Tolerance Root", Font = new Font("Y14.5-2018") } };
    public DimensionStyle Current => FindIndex(CurrentIndex);
    public Guid CurrentId => Current?.Id ?? Guid.Empty;
    public DimensionStyle Find(Guid id, bool ignoreDeleted)
    {
      var d = m_items.FirstOrDefault(c => c.Id == id);
      return d == null || (ignoreDeleted && d.IsDeleted) ? null : d;
    }
    /// <summary>Deletes the styles that no annotation of the document uses (the current style stays); true when one was deleted.</summary>
    public bool PurgeUnused()
    {
      var used = new System.Collections.Generic.HashSet<Guid>(Document.Objects.Where(o => o.Geometry is Geometry.AnnotationBase).Select(o => ((Geometry.AnnotationBase)o.Geometry).DimensionStyleId));
      bool rc = false;
      foreach (var d in m_items.Where(c => !c.IsDeleted && c.Index != CurrentIndex && !used.Contains(c.Id)).ToList())
        rc |= Delete(d.Index, true);
      return rc;
    }
    public bool SetCurrent(int index, bool quiet)
    {
      var d = FindIndex(index);
      if (d == null || d.IsDeleted) return false;
      CurrentIndex = index;
      return true;
    }
    public int Add(string name) { return Add(name, false); }
    public int Add(string name, bool reference)
    {
      var d = Current?.Duplicate() ?? new DimensionStyle();
      d.Name = name; d.Id = Guid.NewGuid(); d.ParentId = Guid.Empty; d.ClearAllFieldOverrides();
      return AddComponent(d);
    }
    public int Add(DimensionStyle dimstyle, bool reference) { return dimstyle == null ? -1 : AddComponent(dimstyle.Duplicate()); }
    public bool Modify(DimensionStyle newSettings, int dimstyleIndex, bool quiet) { return newSettings != null && ReplaceComponent(newSettings.Duplicate(), dimstyleIndex); }
    public bool Modify(DimensionStyle newSettings, Guid dimstyleId, bool quiet)
    {
      var d = FindId(dimstyleId);
      return d != null && Modify(newSettings, d.Index, quiet);
    }
    public override bool Delete(int index, bool quiet) { if (index == CurrentIndex) return false; return base.Delete(index, quiet); }
    public string GetUnusedStyleName() { return GetUnusedStyleName("Dimension Style"); }
    public string GetUnusedStyleName(string rootName)
    {
      for (int i = 1; ; i++) { var n = i == 1 ? rootName : rootName + " " + i.ToString(System.Globalization.CultureInfo.InvariantCulture); if (FindName(n) == null) return n; }
    }
  }
}
