// Stand-in for the host's colour gradient: type, end points and colour stops; evaluates colours.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.Display
{
  /// <summary>
  /// Sorts the stops by position when they are set. ColorAt interpolates only between the stops:
  /// positions beyond either end take the end stop's colour, and no stops give Color.Empty. Type,
  /// points and Repeat are stored but never read.
  /// </summary>
  public class ColorGradient
  {
    List<ColorStop> m_stops = new List<ColorStop>();

    public ColorGradient() { }
    public GradientType GradientType { get; set; } = GradientType.Linear;
    public Geometry.Point3d StartPoint { get; set; }
    public Geometry.Point3d EndPoint { get; set; }
    public double Repeat { get; set; }
    public bool IsValid => m_stops.Count >= 2 && !StartPoint.Equals(EndPoint);
    public ColorStop[] GetColorStops() { return m_stops.ToArray(); }
    public ColorGradient Duplicate()
    {
      return new ColorGradient { GradientType = GradientType, StartPoint = StartPoint, EndPoint = EndPoint, Repeat = Repeat, m_stops = new List<ColorStop>(m_stops) };
    }
    public void SetColorStops(IEnumerable<ColorStop> stops) { m_stops = stops?.OrderBy(s => s.Position).ToList() ?? new List<ColorStop>(); }
    /// <summary>The colour at the normalized position, interpolated between the stops.</summary>
    public Color ColorAt(double t)
    {
      if (m_stops.Count == 0) return Color.Empty;
      if (t <= m_stops[0].Position) return m_stops[0].Color;
      for (int i = 1; i < m_stops.Count; i++)
      {
        if (t > m_stops[i].Position) continue;
        var a = m_stops[i - 1]; var b = m_stops[i];
        double f = b.Position == a.Position ? 0 : (t - a.Position) / (b.Position - a.Position);
        Func<int, int, int> mix = (x, y) => (int)Math.Round(x + (y - x) * f);
        return Color.FromArgb(mix(a.Color.A, b.Color.A), mix(a.Color.R, b.Color.R), mix(a.Color.G, b.Color.G), mix(a.Color.B, b.Color.B));
      }
      return m_stops[m_stops.Count - 1].Color;
    }
  }
}
