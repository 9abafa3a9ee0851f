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
    /// <summary>The host's twelve built-in styles (not in the table), each under an id of its own that never changes: the default style,
    /// the geometric tolerance root style (in the host's symbol font), a style for each length unit display and one for angles in degrees,
    /// minutes and seconds. Each call gives copies, so a caller's changes stay its own.</summary>
    public DimensionStyle[] BuiltInStyles => s_builtInStyles.Select(d => d.Duplicate()).ToArray();
    static readonly DimensionStyle[] s_builtInStyles =
    {
      new DimensionStyle { Name = "Default", Id = new Guid("cf69c254-a6a8-4752-9607-ff29bd8d0138") },
      new DimensionStyle { Name = "Geometric Tolerance Root", Font = new Font("Y14.5-2018"), Id = new Guid("ec9cbfb9-c84c-4724-b6d2-d7442462819a") },
      new DimensionStyle { Name = "Millimeters", DimensionLengthDisplay = DimensionStyle.LengthDisplay.Millmeters, Id = new Guid("4ace3ce0-e07c-4ad1-baaf-3f83583e0208") },
      new DimensionStyle { Name = "Centimeters", DimensionLengthDisplay = DimensionStyle.LengthDisplay.Centimeters, Id = new Guid("e6e9c175-4086-4aec-86e1-311097f4d30c") },
      new DimensionStyle { Name = "Meters", DimensionLengthDisplay = DimensionStyle.LengthDisplay.Meters, Id = new Guid("b74099d7-8b20-4f3d-b38b-53c6e0663ee5") },
      new DimensionStyle { Name = "Kilometers", DimensionLengthDisplay = DimensionStyle.LengthDisplay.Kilometers, Id = new Guid("6deac19a-2c42-4320-943f-26f65b800ce1") },
      new DimensionStyle { Name = "Inches Decimal", DimensionLengthDisplay = DimensionStyle.LengthDisplay.InchesDecimal, Id = new Guid("f7796e68-b6fd-49cd-aff3-e33c8f4a4c73") },
      new DimensionStyle { Name = "Inches Fractional", DimensionLengthDisplay = DimensionStyle.LengthDisplay.InchesFractional, Id = new Guid("5c983778-a9c6-4bc4-9d9a-7b6e5ef14f07") },
      new DimensionStyle { Name = "Feet Decimal", DimensionLengthDisplay = DimensionStyle.LengthDisplay.FeetDecimal, Id = new Guid("339f091f-385b-4129-8eec-10f9c8400c33") },
      new DimensionStyle { Name = "Feet and Inches", DimensionLengthDisplay = DimensionStyle.LengthDisplay.FeetAndInches, Id = new Guid("b4b0b5f2-1d9d-4746-8ac3-b3432e8a1777") },
      new DimensionStyle { Name = "Miles", DimensionLengthDisplay = DimensionStyle.LengthDisplay.Miles, Id = new Guid("9401204e-387a-4d68-aa68-e27954666b80") },
      new DimensionStyle { Name = "Degrees Minutes Seconds", AngleFormat = DimensionStyle.AngleDisplayFormat.DegMinSec, Id = new Guid("c3c4f9e6-6814-4772-a7c4-6533bccef32a") },
    };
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
    /// <summary>Adds a copy of the style; a copy of a built-in style gets an id of its own, as the built-in ids are the host's.</summary>
    public int Add(DimensionStyle dimstyle, bool reference) { return dimstyle == null ? -1 : AddComponent(s_builtInStyles.Any(b => b.Id == dimstyle.Id) ? dimstyle.Duplicate(dimstyle.Name, Guid.NewGuid(), dimstyle.ParentId) : dimstyle.Duplicate()); }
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
