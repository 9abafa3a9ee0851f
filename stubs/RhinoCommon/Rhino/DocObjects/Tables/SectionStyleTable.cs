// Stand-in for the host's section style table, kept in memory.
namespace Rhino.DocObjects.Tables
{
  /// <summary>
  /// Keeps section styles in memory through the shared component table and stores copies on add and
  /// modify; unlike RhinoCommon, the reference flag on Add is ignored here.
  /// </summary>
  public sealed class SectionStyleTable : CommonComponentTable<SectionStyle>
  {
    internal SectionStyleTable(RhinoDoc doc) : base(doc) { }

    internal override void OnChanged(int kind, int index, SectionStyle oldState, SectionStyle newState)
    {
      Document?.RaiseSectionStyleTableEvent(new SectionStyleTableEventArgs(Document, (SectionStyleTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.SectionStyle;
    public int Add(SectionStyle sectionStyle) { return sectionStyle == null ? -1 : AddComponent(sectionStyle.Duplicate()); }
    public int Add(SectionStyle sectionStyle, bool reference) { return Add(sectionStyle); }
    public bool Modify(SectionStyle newSettings, int index, bool quiet) { return newSettings != null && ReplaceComponent(newSettings.Duplicate(), index); }
    public bool Modify(SectionStyle newSettings, System.Guid id, bool quiet) { var s = FindId(id); return s != null && Modify(newSettings, s.Index, quiet); }
    /// <summary>Deletes the section styles it can and gives how many were deleted.</summary>
    public int Delete(System.Collections.Generic.IEnumerable<int> indices, bool quiet) { return System.Linq.Enumerable.Count(System.Linq.Enumerable.ToArray(indices), i => Delete(i, quiet)); }
  }
}
