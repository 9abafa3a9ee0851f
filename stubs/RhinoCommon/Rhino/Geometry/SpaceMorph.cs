// Stand-in for the host's space morph: moves every defining point of a geometry through MorphPoint.
using System;
using System.Linq;

namespace Rhino.Geometry
{
  public abstract class SpaceMorph
  {
    protected SpaceMorph() { }

    public double Tolerance { get; set; }
    public bool QuickPreview { get; set; }
    public bool PreserveStructure { get; set; }

    public abstract Point3d MorphPoint(Point3d point);

    /// <summary>True for geometry whose points this morph can move.</summary>
    public static bool IsMorphable(GeometryBase geometry)
    {
      // Tolerance, QuickPreview and PreserveStructure go unused here, and kinds not listed, such
      // as surfaces and extrusions, are refused, while RhinoCommon morphs them, fitting surfaces
      // to Tolerance.
      return geometry is Point || geometry is LineCurve || geometry is PointCloud || geometry is Mesh || geometry is PolylineCurve || geometry is NurbsCurve || geometry is Brep;
    }

    /// <summary>Moves the geometry's points; false for geometry kinds this morph cannot move.</summary>
    public bool Morph(GeometryBase geometry)
    {
      switch (geometry)
      {
        case Point p: p.Location = MorphPoint(p.Location); return true;
        case PointCloud pc:
          for (int i = 0; i < pc.m_points.Count; i++) pc.m_points[i] = MorphPoint(pc.m_points[i]);
          return true;
        case Mesh m:
          for (int i = 0; i < m.Vertices.Count; i++) m.Vertices.SetVertex(i, MorphPoint(m.Vertices.Point3dAt(i)));
          return true;
        case LineCurve lc: lc.Line = new Line(MorphPoint(lc.Line.From), MorphPoint(lc.Line.To)); return true;
        case PolylineCurve pl:
          for (int i = 0; i < pl.PointCount; i++) pl.SetPoint(i, MorphPoint(pl.Point(i)));
          return true;
        case NurbsCurve nc:
          for (int i = 0; i < nc.Points.Count; i++) { nc.Points.GetPoint(i, out Point3d q); nc.Points.SetPoint(i, MorphPoint(q)); }
          return true;
        case Brep b:
          foreach (var f in b.m_faces) for (int i = 0; i < f.Count; i++) f[i] = MorphPoint(f[i]);
          return true;
        default:
          return false;
      }
    }
    public bool Morph(ref Plane plane)
    {
      var o = MorphPoint(plane.Origin);
      var x = MorphPoint(plane.Origin + plane.XAxis) - o;
      var y = MorphPoint(plane.Origin + plane.YAxis) - o;
      var p = new Plane(o, x, y);
      if (!p.IsValid) return false;
      plane = p;
      return true;
    }
  }
}
