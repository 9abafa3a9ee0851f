// Stand-in for the host's extrusion: a profile in the plane at the path start, swept along a straight path.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class Extrusion : Surface
  {
    Curve m_profile2d;     // profile in the XY plane of the profile frame
    Plane m_frame = Plane.WorldXY; // profile frame at the path start: Z along the path, Y the up direction
    double m_length;
    bool m_capped;
    Interval? m_du, m_dv;

    public Extrusion() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Extrusion;
    public Point3d PathStart => m_frame.Origin;
    public Point3d PathEnd => m_frame.Origin + m_frame.ZAxis * m_length;
    public Vector3d PathTangent => m_frame.ZAxis;
    public bool IsSolid => m_capped && m_profile2d != null && m_profile2d.IsClosed;
    public int CapCount => IsSolid ? 2 : 0;
    public int ProfileCount => m_profile2d == null ? 0 : 1;

    /// <summary>Profile plane to world at the normalized path position s (0 start, 1 end).</summary>
    public Transform GetProfileTransformation(double s)
    {
      var p = m_frame;
      p.Origin = m_frame.Origin + m_frame.ZAxis * (m_length * s);
      return Geometry.Transform.PlaneToPlane(Plane.WorldXY, p);
    }
    /// <summary>The profile at the bottom (ExtrusionBottomProfile) or top (ExtrusionTopProfile) of the path.</summary>
    public Curve Profile3d(ComponentIndex ci)
    {
      if (ci.ComponentIndexType == ComponentIndexType.ExtrusionBottomProfile) return Profile3d(ci.Index, 0);
      if (ci.ComponentIndexType == ComponentIndexType.ExtrusionTopProfile) return Profile3d(ci.Index, 1);
      return null;
    }
    public Curve Profile3d(int profileIndex, double s)
    {
      if (m_profile2d == null || profileIndex != 0) return null;
      var c = (Curve)m_profile2d.Duplicate();
      c.Transform(GetProfileTransformation(s));
      return c;
    }
    /// <summary>The profile is a planar curve in the world XY plane; capped needs it closed.</summary>
    public bool SetOuterProfile(Curve outerProfile, bool cap)
    {
      if (outerProfile == null) return false;
      m_profile2d = (Curve)outerProfile.Duplicate();
      m_capped = cap && outerProfile.IsClosed;
      return true;
    }
    public bool SetPathAndUp(Point3d a, Point3d b, Vector3d up)
    {
      var z = b - a;
      double len = z.Length;
      if (len <= 0) return false;
      z.Unitize();
      var y = up - z * (up * z);
      if (!y.Unitize()) return false;
      m_frame = new Plane(a, Vector3d.CrossProduct(y, z), y);
      m_length = len;
      return true;
    }

    List<Curve> m_inner = new List<Curve>();
    /// <summary>A hole profile (closed, in the profile plane) of a capped extrusion.</summary>
    public bool AddInnerProfile(Curve innerProfileCurve)
    {
      if (innerProfileCurve == null || !innerProfileCurve.IsClosed || m_profile2d == null || !m_profile2d.IsClosed) return false;
      m_inner.Add((Curve)innerProfileCurve.Duplicate());
      return true;
    }
    public int ProfileCountWithHoles => ProfileCount + m_inner.Count;
    /// <summary>The profile plane at the normalized path position s.</summary>
    public Plane GetPathPlane(double s) { var p = m_frame; p.Origin = m_frame.Origin + m_frame.ZAxis * (m_length * s); return p; }
    /// <summary>The end plane normals; zero means square to the path.</summary>
    public Vector3d MiterPlaneNormalAtStart { get; set; } = Vector3d.Zero;
    public Vector3d MiterPlaneNormalAtEnd { get; set; } = Vector3d.Zero;
    /// <summary>The profiles at both ends and the path-direction lines at the profile's kinks (or four seams when smooth).</summary>
    public Curve[] GetWireframe()
    {
      if (m_profile2d == null) return new Curve[0];
      var curves = new List<Curve>();
      foreach (var prof in new[] { m_profile2d }.Concat(m_inner))
      {
        var c0 = (Curve)prof.Duplicate(); c0.Transform(GetProfileTransformation(0)); curves.Add(c0);
        var c1 = (Curve)prof.Duplicate(); c1.Transform(GetProfileTransformation(1)); curves.Add(c1);
        IEnumerable<Point3d> seams;
        if (prof.TryGetPolyline(out Polyline pl)) seams = pl.IsClosed ? pl.Take(pl.Count - 1) : pl;
        else { var d = prof.Domain; seams = Enumerable.Range(0, 4).Select(i => prof.PointAt(d.ParameterAt(i / 4.0))); }
        var t0 = GetProfileTransformation(0); var t1 = GetProfileTransformation(1);
        foreach (var p in seams) curves.Add(new LineCurve(t0 * p, t1 * p));
      }
      return curves.ToArray();
    }
    /// <summary>Extrudes a planar curve along its plane normal by the height.</summary>
    public static Extrusion Create(Curve planarCurve, double height, bool cap)
    {
      if (planarCurve == null || height == 0 || !planarCurve.TryGetPlane(out Plane plane)) return null;
      var e = new Extrusion();
      var profile = (Curve)planarCurve.Duplicate();
      profile.Transform(Geometry.Transform.PlaneToPlane(plane, Plane.WorldXY));
      e.SetOuterProfile(profile, cap);
      e.m_frame = plane;
      if (height < 0) e.m_frame.Origin = plane.Origin + plane.ZAxis * height;
      e.m_length = Math.Abs(height);
      return e;
    }
    public static Extrusion CreateBoxExtrusion(Box box, bool cap)
    {
      if (!box.IsValid) return null;
      var e = new Extrusion();
      e.SetOuterProfile(new PolylineCurve(new[] { new Point3d(box.X.T0, box.Y.T0, 0), new Point3d(box.X.T1, box.Y.T0, 0), new Point3d(box.X.T1, box.Y.T1, 0), new Point3d(box.X.T0, box.Y.T1, 0), new Point3d(box.X.T0, box.Y.T0, 0) }), cap);
      var p = box.Plane;
      p.Origin = p.PointAt(0, 0, box.Z.T0);
      e.m_frame = p;
      e.m_length = box.Z.Length;
      return e;
    }
    public static Extrusion CreateCylinderExtrusion(Cylinder cylinder, bool capBottom, bool capTop)
    {
      if (!cylinder.IsValid) return null;
      var e = new Extrusion();
      e.SetOuterProfile(new ArcCurve(new Circle(Plane.WorldXY, cylinder.Radius)), capBottom && capTop);
      e.m_frame = cylinder.CircleAt(cylinder.Height1).Plane;
      e.m_length = cylinder.TotalHeight;
      return e;
    }

    /// <summary>A cylinder when the profile is a circle about the path and the ends are square to it.</summary>
    public bool TryGetFiniteCylinder(out Cylinder cylinder, double tolerance)
    {
      cylinder = Cylinder.Unset;
      if (m_profile2d == null || m_length <= 0 || !MiterPlaneNormalAtStart.IsZero || !MiterPlaneNormalAtEnd.IsZero) return false;
      if (!m_profile2d.TryGetCircle(out Circle c)) return false;
      var plane = m_frame;
      plane.Origin = m_frame.PointAt(c.Center.X, c.Center.Y, 0);
      cylinder = new Cylinder(new Circle(plane, c.Radius), m_length);
      return true;
    }

    Interval ProfileDomain => m_profile2d?.Domain ?? new Interval(0, 1);
    bool m_transposed; // u and v swapped
    /// <summary>A copy with u and v swapped.</summary>
    public override Surface Transpose(bool setTransposedFlag) { var e = (Extrusion)Duplicate(); e.m_transposed = !m_transposed; return e; }
    public override Interval Domain(int direction) { if (m_transposed) direction = 1 - direction; return direction == 0 ? (m_du ?? ProfileDomain) : (m_dv ?? new Interval(0, m_length)); }
    public override bool SetDomain(int direction, Interval domain)
    {
      if (!domain.IsIncreasing) return false;
      if (m_transposed) direction = 1 - direction;
      if (direction == 0) m_du = domain; else m_dv = domain;
      return true;
    }
    internal override Point3d Evaluate(double u, double v)
    {
      if (m_profile2d == null) return Point3d.Unset;
      if (m_transposed) { var w = u; u = v; v = w; }
      double t = m_du.HasValue ? ProfileDomain.ParameterAt(m_du.Value.NormalizedParameterAt(u)) : u;
      double s = m_dv.HasValue ? m_dv.Value.NormalizedParameterAt(v) : (m_length > 0 ? v / m_length : 0);
      return GetProfileTransformation(s) * m_profile2d.PointAt(t);
    }
    internal override void ApplyTransform(Transform xform)
    {
      var end = xform * PathEnd;
      var profile = Profile3d(0, 0);
      var frame = m_frame; frame.Transform(xform);
      if (profile != null) { profile.Transform(xform); profile.Transform(Geometry.Transform.PlaneToPlane(frame, Plane.WorldXY)); m_profile2d = profile; }
      m_frame = frame;
      m_length = (end - frame.Origin) * frame.ZAxis;
    }
    internal override GeometryBase DuplicateShallowCopy() { var e = (Extrusion)base.DuplicateShallowCopy(); e.m_profile2d = (Curve)m_profile2d?.Duplicate(); e.m_inner = m_inner.Select(c => (Curve)c.Duplicate()).ToList(); return e; }

    /// <summary>Side faces for polyline profiles, plus caps when capped; other profiles have no polygon form.</summary>
    public override Brep ToBrep() { return ToBrep(false); }
    public Brep ToBrep(bool splitKinkyFaces)
    {
      var profile = Profile3d(0, 0);
      if (profile == null || m_inner.Count > 0 || !profile.TryGetPolyline(out Polyline pl)) return null;
      var path = m_frame.ZAxis * m_length;
      var faces = new List<IEnumerable<Point3d>>();
      for (int i = 0; i + 1 < pl.Count; i++) faces.Add(new[] { pl[i], pl[i + 1], pl[i + 1] + path, pl[i] + path });
      if (IsSolid)
      {
        var ring = pl.Take(pl.Count - 1).ToList();
        faces.Add(Enumerable.Reverse(ring).ToList());
        faces.Add(ring.Select(p => p + path).ToList());
      }
      return new Brep(faces);
    }
  }
}
