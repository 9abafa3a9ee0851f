// Stand-in for the host's 2-D screen path drawn by the display pipeline: it keeps its figures (as curves in the XY plane, in screen pixels) and draws nothing.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class Display2dPath : IDisposable
  {
    readonly List<Curve> m_figures = new List<Curve>();
    /// <summary>The figures added, in order.</summary>
    public Curve[] Figures => m_figures.ToArray();

    public void AddLine(Point2d from, Point2d to) { m_figures.Add(new LineCurve(new Point3d(from.X, from.Y, 0), new Point3d(to.X, to.Y, 0))); }

    /// <summary>The ellipse inside the box with the corner and size.</summary>
    public void AddEllipse(Point2d corner, double width, double height)
    {
      var center = new Point3d(corner.X + width / 2, corner.Y + height / 2, 0);
      m_figures.Add(new Ellipse(new Plane(center, Vector3d.ZAxis), width / 2, height / 2).ToNurbsCurve());
    }

    public void AddPolyline(IEnumerable<Point2d> points)
    {
      var pts = new List<Point3d>();
      foreach (var p in points) pts.Add(new Point3d(p.X, p.Y, 0));
      m_figures.Add(new PolylineCurve(pts));
    }

    public void Dispose() { }
  }
}
