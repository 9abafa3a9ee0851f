// Stand-in for the host's hatch pattern: fill type and line families; reads .pat files.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  /// <summary>
  /// Keeps the pattern's line families in a list and draws them in managed code.
  /// CreatePreviewGeometry passes a width-by-height rectangle to FillLines. FillLines steps
  /// parallel lines across the loops' extent along each family's normal, pairs the sorted edge
  /// crossings by the even-odd rule, and splits each span into dashes. ReadFromFile and WriteToFile
  /// convert patterns to and from .pat text. Duplicate gives the copy its own list, but the
  /// HatchLine objects in it stay shared.
  /// </summary>
  [Serializable]
  public class HatchPattern : ModelComponent
  {
    List<HatchLine> m_lines = new List<HatchLine>();

    public HatchPattern() { }
    /// <summary>A copy of another pattern (name, description, fill and lines).</summary>
    public HatchPattern(HatchPattern other) : this()
    {
      if (other == null) return;
      Name = other.Name; Description = other.Description; FillType = other.FillType;
      AlwaysModelDistances = other.AlwaysModelDistances; PatternUnitSystem = other.PatternUnitSystem;
      SetHatchLines(other.HatchLines);
    }

    public override ModelComponentType ComponentType => ModelComponentType.HatchPattern;
    public string Description { get; set; }
    public HatchPatternFillType FillType { get; set; } = HatchPatternFillType.Lines;
    public IEnumerable<HatchLine> HatchLines => m_lines.ToArray();
    public int HatchLineCount => m_lines.Count;
    public int AddHatchLine(HatchLine hatchLine) { m_lines.Add(hatchLine); return m_lines.Count - 1; }
    public bool RemoveHatchLine(int index) { if (index < 0 || index >= m_lines.Count) return false; m_lines.RemoveAt(index); return true; }
    public void RemoveAllHatchLines() { m_lines.Clear(); }
    public int SetHatchLines(IEnumerable<HatchLine> hatchLines) { m_lines = hatchLines?.ToList() ?? new List<HatchLine>(); return m_lines.Count; }

    public bool AlwaysModelDistances { get; set; }
    public UnitSystem PatternUnitSystem { get; set; } = UnitSystem.None;

    /// <summary>Pattern lines clipped to the rectangle (0,0)-(width,height), turned by the angle.</summary>
    public Line[] CreatePreviewGeometry(int width, int height, double angle)
    {
      if (FillType != HatchPatternFillType.Lines || width <= 0 || height <= 0) return new Line[0];
      var loop = new List<Point2d> { new Point2d(0, 0), new Point2d(width, 0), new Point2d(width, height), new Point2d(0, height) };
      var lines = new List<Line>();
      double scale = Math.Max(width, height) / 8.0;
      foreach (var hl in m_lines) lines.AddRange(FillLines(hl, new[] { loop }, scale, angle, Plane.WorldXY));
      return lines.ToArray();
    }

    /// <summary>The family's lines (scaled, turned) inside the loops (even-odd rule), in the plane; dashes are cut out.</summary>
    internal static IEnumerable<Line> FillLines(HatchLine hl, IList<List<Point2d>> loops, double scale, double rotation, Plane plane)
    {
      double a = hl.AngleRadians + rotation;
      var dir = new Vector2d(Math.Cos(a), Math.Sin(a));
      var nrm = new Vector2d(-dir.Y, dir.X);
      var off = hl.Offset;
      double spacing = Math.Abs(off.Y) * scale;
      if (spacing <= 0) yield break;
      var bp = new Point2d(hl.BasePoint.X * scale, hl.BasePoint.Y * scale);
      double bn = bp.X * nrm.X + bp.Y * nrm.Y;
      double nMin = double.MaxValue, nMax = double.MinValue;
      foreach (var loop in loops) foreach (var p in loop) { double n = p.X * nrm.X + p.Y * nrm.Y; nMin = Math.Min(nMin, n); nMax = Math.Max(nMax, n); }
      if (nMin > nMax) yield break;
      int k0 = (int)Math.Ceiling((nMin - bn) / spacing), k1 = (int)Math.Floor((nMax - bn) / spacing);
      if (k1 - k0 > 10000) k1 = k0 + 10000;
      var dashes = hl.Dashes.Select(d => d * scale).ToArray();
      double period = dashes.Sum(Math.Abs);
      for (int k = k0; k <= k1; k++)
      {
        double n = bn + k * spacing;
        double shift = k * off.X * scale;
        var ts = new List<double>();
        foreach (var loop in loops)
          for (int i = 0; i < loop.Count; i++)
          {
            var p = loop[i]; var q = loop[(i + 1) % loop.Count];
            double np = p.X * nrm.X + p.Y * nrm.Y - n, nq = q.X * nrm.X + q.Y * nrm.Y - n;
            if ((np > 0) == (nq > 0)) continue;
            double f = np / (np - nq);
            double x = p.X + (q.X - p.X) * f, y = p.Y + (q.Y - p.Y) * f;
            ts.Add(x * dir.X + y * dir.Y);
          }
        ts.Sort();
        for (int i = 0; i + 1 < ts.Count; i += 2)
        {
          double t0 = ts[i], t1 = ts[i + 1];
          if (period <= 0) { yield return Segment(plane, dir, nrm, n, t0, t1); continue; }
          double origin = bp.X * dir.X + bp.Y * dir.Y + shift;
          double start = origin + Math.Floor((t0 - origin) / period) * period;
          for (double s = start; s < t1; s += period)
          {
            double pos = s;
            foreach (var d in dashes)
            {
              double len = Math.Abs(d);
              if (d >= 0)
              {
                double a0 = Math.Max(pos, t0), a1 = Math.Min(pos + len, t1);
                if (a1 > a0 || (len == 0 && pos >= t0 && pos <= t1)) yield return Segment(plane, dir, nrm, n, a0, Math.Max(a0, a1));
              }
              pos += len;
            }
          }
        }
      }
    }
    static Line Segment(Plane plane, Vector2d dir, Vector2d nrm, double n, double t0, double t1)
    {
      return new Line(plane.PointAt(dir.X * t0 + nrm.X * n, dir.Y * t0 + nrm.Y * n), plane.PointAt(dir.X * t1 + nrm.X * n, dir.Y * t1 + nrm.Y * n));
    }

    public HatchPattern Duplicate()
    {
      var h = (HatchPattern)MemberwiseClone();
      h.m_lines = new List<HatchLine>(m_lines);
      h.CopyUserStringsFrom(this);
      return h;
    }
    internal override string CrcContent()
    {
      var inv = CultureInfo.InvariantCulture;
      return FillType + "|" + string.Join(";", m_lines.Select(l => string.Format(inv, "{0},{1},{2},{3},{4},{5}", l.AngleRadians, l.BasePoint.X, l.BasePoint.Y, l.Offset.X, l.Offset.Y, string.Join(",", l.Dashes))));
    }

    /// <summary>Reads the patterns of a .pat file ("*name, description" then "angle, x, y, dx, dy [, dashes]" lines).</summary>
    public static HatchPattern[] ReadFromFile(string filename, bool quiet)
    {
      // The quiet flag is not read here: a missing file gives an empty array and unparsable lines
      // are skipped without notice, whereas RhinoCommon uses the flag to decide whether read
      // errors are reported.
      if (!File.Exists(filename)) return new HatchPattern[0];
      var result = new List<HatchPattern>();
      HatchPattern current = null;
      var inv = CultureInfo.InvariantCulture;
      foreach (var raw in File.ReadAllLines(filename))
      {
        var line = raw.Trim();
        int comment = line.IndexOf(';');
        if (comment >= 0) line = line.Substring(0, comment).Trim();
        if (line.Length == 0) continue;
        if (line[0] == '*')
        {
          var head = line.Substring(1).Split(new[] { ',' }, 2);
          current = new HatchPattern { Name = head[0].Trim(), Description = head.Length > 1 ? head[1].Trim() : string.Empty };
          result.Add(current);
          continue;
        }
        if (current == null) continue;
        var parts = line.Split(',').Select(p => p.Trim()).ToArray();
        if (parts.Length < 5) continue;
        var v = new double[parts.Length];
        bool ok = true;
        for (int i = 0; i < parts.Length; i++) ok &= double.TryParse(parts[i], NumberStyles.Float, inv, out v[i]);
        if (!ok) continue;
        current.AddHatchLine(new HatchLine(RhinoMath.ToRadians(v[0]), new Point2d(v[1], v[2]), new Vector2d(v[3], v[4]), v.Skip(5)));
      }
      foreach (var p in result) if (p.HatchLineCount == 0) p.FillType = HatchPatternFillType.Solid;
      return result.ToArray();
    }

    public static bool WriteToFile(string filename, HatchPattern pattern) { return pattern != null && WriteToFile(filename, new[] { pattern }); }
    /// <summary>Writes the patterns to a .pat file in the form ReadFromFile reads.</summary>
    public static bool WriteToFile(string filename, IEnumerable<HatchPattern> patterns)
    {
      if (string.IsNullOrEmpty(filename) || patterns == null) return false;
      var inv = CultureInfo.InvariantCulture;
      var text = new System.Text.StringBuilder();
      foreach (var p in patterns)
      {
        if (p == null) continue;
        text.AppendLine("*" + p.Name + (string.IsNullOrEmpty(p.Description) ? "" : ", " + p.Description));
        foreach (var l in p.m_lines)
          text.AppendLine(string.Join(", ", new[] { RhinoMath.ToDegrees(l.AngleRadians), l.BasePoint.X, l.BasePoint.Y, l.Offset.X, l.Offset.Y }.Concat(l.Dashes).Select(v => v.ToString("R", inv))));
      }
      try { File.WriteAllText(filename, text.ToString()); return true; }
      catch (IOException) { return false; }
      catch (UnauthorizedAccessException) { return false; }
    }

    /// <summary>The patterns every document starts with.</summary>
    public static class Defaults
    {
      static HatchPattern Lines(string name, params HatchLine[] lines)
      {
        var h = new HatchPattern { Name = name, FillType = HatchPatternFillType.Lines };
        h.SetHatchLines(lines);
        return h;
      }
      static HatchLine L(double degrees, double offset) { return new HatchLine(RhinoMath.ToRadians(degrees), Point2d.Origin, new Vector2d(0, offset), null); }
      public static HatchPattern Solid => new HatchPattern { Name = "Solid", FillType = HatchPatternFillType.Solid };
      public static HatchPattern Hatch1 => Lines("Hatch1", L(45, 0.125));
      public static HatchPattern Hatch2 => Lines("Hatch2", L(45, 0.5), new HatchLine(RhinoMath.ToRadians(45), new Point2d(0, 0.125), new Vector2d(0, 0.5), null));
      public static HatchPattern Hatch3 => Lines("Hatch3", L(45, 0.125), L(135, 0.125));
      public static HatchPattern HatchDash => Lines("HatchDash", L(45, 0.125), new HatchLine(RhinoMath.ToRadians(135), Point2d.Origin, new Vector2d(0, 0.125), new[] { 0.125, -0.125 }));
      public static HatchPattern Dash => Lines("Dash", new HatchLine(RhinoMath.ToRadians(45), Point2d.Origin, new Vector2d(0, 0.125), new[] { 0.125, -0.125 }));
      public static HatchPattern Grid => Lines("Grid", L(0, 0.25), L(90, 0.25));
      public static HatchPattern Grid60 => Lines("Grid60", L(0, 0.25), L(60, 0.25), L(120, 0.25));
      public static HatchPattern Plus => Lines("Plus", new HatchLine(0, new Point2d(-0.125, 0), new Vector2d(0, 1), new[] { 0.25, -0.75 }), new HatchLine(Math.PI / 2, new Point2d(0, -0.125), new Vector2d(0, 1), new[] { 0.25, -0.75 }));
      public static HatchPattern Squares => Lines("Squares", new HatchLine(0, Point2d.Origin, new Vector2d(0, 0.25), new[] { 0.25, -0.25 }), new HatchLine(Math.PI / 2, Point2d.Origin, new Vector2d(0, 0.25), new[] { 0.25, -0.25 }));
    }
  }
}
