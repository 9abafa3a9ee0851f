// Stand-in for the host's linetype (line pattern): dash segments, width, caps, joins and taper.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  [Serializable]
  public class Linetype : ModelComponent
  {
    List<double> m_segments = new List<double>(); // positive = dash, negative = gap
    List<Point2d> m_taper;

    public Linetype() { }
    /// <summary>A copy of another linetype (name, pattern, width, caps, joins, taper and shapes).</summary>
    public Linetype(Linetype other) : this()
    {
      if (other == null) return;
      Name = other.Name;
      CopyFrom(other);
    }

    /// <summary>The line patterns of a pattern file: "*Name,description" starts one, the next "A,..." line holds its
    /// dashes (positive), gaps (negative) and dots (zero).</summary>
    public static Linetype[] ReadFromFile(string path)
    {
      var result = new List<Linetype>();
      Linetype current = null;
      foreach (var raw in System.IO.File.ReadAllLines(path))
      {
        var line = raw.Trim();
        if (line.Length == 0 || line.StartsWith(";")) continue;
        if (line.StartsWith("*"))
        {
          current = new Linetype { Name = line.Substring(1).Split(',')[0].Trim() };
          result.Add(current);
        }
        else if (current != null && current.SegmentCount == 0 && (line.StartsWith("A,") || line.StartsWith("a,")))
        {
          foreach (var item in line.Substring(2).Split(','))
            if (double.TryParse(item.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double length))
              current.AppendSegment(length, length >= 0);
        }
      }
      return result.ToArray();
    }

    public override ModelComponentType ComponentType => ModelComponentType.LinePattern;

    public int SegmentCount => m_segments.Count;
    public double PatternLength => m_segments.Sum(Math.Abs);
    public bool GetSegment(int index, out double length, out bool isSolid)
    {
      length = 0; isSolid = false;
      if (index < 0 || index >= m_segments.Count) return false;
      length = Math.Abs(m_segments[index]); isSolid = m_segments[index] >= 0;
      return true;
    }
    public bool SetSegment(int index, double length, bool isSolid)
    {
      if (index < 0 || index >= m_segments.Count) return false;
      m_segments[index] = isSolid ? Math.Abs(length) : -Math.Abs(length);
      return true;
    }
    public int AppendSegment(double length, bool isSolid) { m_segments.Add(isSolid ? Math.Abs(length) : -Math.Abs(length)); return m_segments.Count - 1; }
    public bool RemoveSegment(int index) { if (index < 0 || index >= m_segments.Count) return false; m_segments.RemoveAt(index); return true; }
    /// <summary>Sets the pattern: positive lengths are dashes, negative lengths are gaps.</summary>
    public bool SetSegments(IEnumerable<double> segments) { m_segments = segments?.ToList() ?? new List<double>(); return true; }
    public bool ClearPattern() { m_segments.Clear(); return true; }

    public double Width { get; set; }
    public UnitSystem WidthUnits { get; set; } = UnitSystem.None;
    public LineCapStyle LineCapStyle { get; set; } = LineCapStyle.Round;
    public LineJoinStyle LineJoinStyle { get; set; } = LineJoinStyle.Round;
    public bool AlwaysModelDistances { get; set; }

    /// <summary>Taper points: x is the normalized position along the curve, y the width there.</summary>
    public Point2d[] GetTaperPoints() { return m_taper?.ToArray() ?? new Point2d[0]; }
    public bool SetTaper(double startWidth, double endWidth)
    {
      m_taper = new List<Point2d> { new Point2d(0, startWidth), new Point2d(1, endWidth) };
      return true;
    }
    public bool SetTaper(double startWidth, Point2d taperPoint, double endWidth)
    {
      if (taperPoint.X <= 0 || taperPoint.X >= 1) return false;
      m_taper = new List<Point2d> { new Point2d(0, startWidth), taperPoint, new Point2d(1, endWidth) };
      return true;
    }
    public void RemoveTaper() { m_taper = null; }

    List<Geometry.GeometryBase> m_shapes = new List<Geometry.GeometryBase>();
    /// <summary>True when curves or text are repeated along the pattern.</summary>
    public bool HasShapes => m_shapes.Count > 0;
    /// <summary>Adds a copy of a curve or text to repeat along the pattern, placed at the segment's start.</summary>
    public bool AddShape(Geometry.GeometryBase shape, int segmentIndex)
    {
      if (!(shape is Geometry.Curve) && !(shape is Geometry.TextEntity)) return false;
      m_shapes.Add(shape.Duplicate());
      return true;
    }
    /// <summary>The distance from one shape to the next along the curve.</summary>
    public double ShapeSpacing { get; set; }
    /// <summary>The room left in the line around each shape.</summary>
    public double ShapeGap { get; set; }

    /// <summary>The linetype's index in its document's table.</summary>
    public int LinetypeIndex => Index;
    /// <summary>The pattern of the program's own linetypes (Continuous, By Layer, By Parent) cannot be edited.</summary>
    public bool IsPatternLocked => IsSystemComponent;
    /// <summary>The pattern as text: the segment lengths separated by commas, gaps negative; lengths are kept in
    /// millimeters and given in inches when not asked for millimeters.</summary>
    public string PatternString(bool millimeters)
    {
      return string.Join(", ", m_segments.Select(v => (millimeters ? v : v / 25.4).ToString("0.####", System.Globalization.CultureInfo.InvariantCulture)));
    }
    /// <summary>Writes the changed settings of a document linetype back to its table (raising the table's modify event).</summary>
    public bool CommitChanges()
    {
      var table = Document?.Linetypes;
      if (table == null || Index < 0 || table[Index] == null) return false;
      if (ReferenceEquals(table[Index], this)) { table.OnChanged(3, Index, this, this); return true; }
      return table.Modify(this, Index, true);
    }
    public Linetype DuplicateLinetype() { return Duplicate(); }
    public Linetype Duplicate()
    {
      var l = (Linetype)MemberwiseClone();
      l.m_segments = new List<double>(m_segments);
      l.m_shapes = new List<Geometry.GeometryBase>(m_shapes);
      l.m_taper = m_taper == null ? null : new List<Point2d>(m_taper);
      l.CopyUserStringsFrom(this);
      return l;
    }
    public void CopyFrom(Linetype other)
    {
      m_segments = new List<double>(other.m_segments);
      m_taper = other.m_taper == null ? null : new List<Point2d>(other.m_taper);
      Width = other.Width; WidthUnits = other.WidthUnits; LineCapStyle = other.LineCapStyle; LineJoinStyle = other.LineJoinStyle;
      AlwaysModelDistances = other.AlwaysModelDistances;
      m_shapes = new List<Geometry.GeometryBase>(other.m_shapes); ShapeSpacing = other.ShapeSpacing; ShapeGap = other.ShapeGap;
    }


    internal override string CrcContent()
    {
      return string.Join("|", m_segments) + "|" + Width + "|" + WidthUnits + "|" + LineCapStyle + "|" + LineJoinStyle + "|" + (m_taper == null ? "" : string.Join(";", m_taper));
    }

    static Linetype Make(string name, Guid id, params double[] segments)
    {
      var l = new Linetype { Name = name, Id = id };
      l.SetSegments(segments);
      l.IsSystemComponent = name == "Continuous" || name == "By Layer" || name == "By Parent";
      return l;
    }
    public static Linetype Continuous => Make("Continuous", new Guid("3999bed5-78ee-4d73-a059-032224c6fd55"), 1.0);
    public static Linetype ByLayer => Make("By Layer", new Guid("913882da-bbb9-4afb-a2ef-c1ac9d9f35c5"), 1.0);
    public static Linetype ByParent => Make("By Parent", new Guid("ef59d771-5099-4f60-99a4-6be84dc2dbc5"), 1.0);
    public static Linetype Border => Make("Border", new Guid("93eb3c75-bdde-4d9b-8aa7-6a2fa8d3a8a4"), 1.0, -0.5, 1.0, -0.5, 0.0, -0.5);
    public static Linetype Center => Make("Center", new Guid("ec82a826-0a4d-4c83-b8f2-e2b2d4a07b0d"), 2.0, -0.5, 0.5, -0.5);
    public static Linetype DashDot => Make("DashDot", new Guid("cdb6e6b8-38ff-4263-b9ef-1b20c8e6c4a8"), 1.0, -0.25, 0.0, -0.25);
    public static Linetype Dashed => Make("Dashed", new Guid("d1b6bc82-9848-4d0b-9b9a-4d2e6e8d4c5c"), 1.0, -0.25);
    public static Linetype Dots => Make("Dots", new Guid("c1b4b3a4-1d69-4c59-a9b8-0a17c8f8f6f5"), 0.0, -0.25);
    public static Linetype Hidden => Make("Hidden", new Guid("f5ddf4c5-1e3f-42de-85f2-9b6e2f2d6f1a"), 0.25, -0.25);
  }
}
