// Stand-in for one line family of a hatch pattern: angle, base point, offset and dashes.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  /// <summary>
  /// Stores the angle in radians, which AngleDegrees and Angle read through, and keeps the dashes
  /// in a list handed out only as copies.
  /// </summary>
  [Serializable]
  public class HatchLine : Runtime.CommonObject
  {
    List<double> m_dashes = new List<double>();

    public HatchLine() { Offset = new Vector2d(0, 1); }
    public HatchLine(double angle, Point2d basePoint, Vector2d offset, IEnumerable<double> dashes)
    {
      AngleRadians = angle; BasePoint = basePoint; Offset = offset;
      if (dashes != null) m_dashes.AddRange(dashes);
    }

    public double AngleRadians { get; set; }
    public double AngleDegrees { get { return RhinoMath.ToDegrees(AngleRadians); } set { AngleRadians = RhinoMath.ToRadians(value); } }
    public Point2d BasePoint { get; set; }
    public double Angle { get { return AngleRadians; } set { AngleRadians = value; } }
    public double[] GetDashes() { return m_dashes.ToArray(); }
    public Vector2d Offset { get; set; }
    public int DashCount => m_dashes.Count;
    public double PatternLength => m_dashes.Sum(Math.Abs);
    public double GetDash(int dashIndex) { return dashIndex >= 0 && dashIndex < m_dashes.Count ? m_dashes[dashIndex] : 0.0; }
    public void AppendDash(double dash) { m_dashes.Add(dash); }
    public void SetDashes(IEnumerable<double> dashes) { m_dashes = dashes?.ToList() ?? new List<double>(); }
    public double[] Dashes => m_dashes.ToArray();
  }
}
