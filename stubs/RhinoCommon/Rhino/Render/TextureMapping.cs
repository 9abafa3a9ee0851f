// Stand-in for the host's texture mapping: a mapping primitive (plane, box, cylinder, sphere, mesh)
// placed by offset, size and rotation, with a UVW shift, repeat and rotation.
using System;
using Rhino.Geometry;

namespace Rhino.Render
{
  [Serializable]
  public class TextureMapping : DocObjects.ModelComponent
  {
    Point3d m_offset = Point3d.Origin;
    Vector3d m_size = new Vector3d(1, 1, 1), m_rotation, m_uvw_shift, m_uvw_repeat = new Vector3d(1, 1, 1), m_uvw_rotation;
    Mesh m_mesh;

    TextureMapping(TextureMappingType type) { MappingType = type; }

    public override DocObjects.ModelComponentType ComponentType => DocObjects.ModelComponentType.TextureMapping;
    public TextureMappingType MappingType { get; private set; }
    public TextureSpace TextureSpace { get; set; } = TextureSpace.Single;
    public Projection Projection { get; set; } = Projection.ClosestPoint;
    public bool Capped { get; set; }

    static TextureMapping Primitive(TextureMappingType type, Plane plane, Interval dx, Interval dy, Interval dz, bool capped)
    {
      var t = new TextureMapping(type) { Capped = capped };
      t.m_offset = plane.PointAt(dx.Mid, dy.Mid, dz.Mid);
      t.m_size = new Vector3d(dx.Length, dy.Length, dz.Length);
      t.m_rotation = RotationDegrees(plane);
      return t;
    }
    /// <summary>Euler angles (degrees, X then Y then Z) that turn the world axes into the plane's axes.</summary>
    static Vector3d RotationDegrees(Plane p)
    {
      var x = p.XAxis; var y = p.YAxis; var z = p.ZAxis;
      double ry = Math.Asin(Math.Max(-1, Math.Min(1, -x.Z)));
      double rx = Math.Atan2(y.Z, z.Z), rz = Math.Atan2(x.Y, x.X);
      return new Vector3d(RhinoMath.ToDegrees(rx), RhinoMath.ToDegrees(ry), RhinoMath.ToDegrees(rz));
    }

    public static TextureMapping CreateSurfaceParameterMapping() { return new TextureMapping(TextureMappingType.SurfaceParameters); }
    public static TextureMapping CreatePlaneMapping(Plane plane, Interval dx, Interval dy, Interval dz) { return Primitive(TextureMappingType.PlaneMapping, plane, dx, dy, dz, false); }
    public static TextureMapping CreatePlaneMapping(Plane plane, Interval dx, Interval dy, Interval dz, bool capped) { return Primitive(TextureMappingType.PlaneMapping, plane, dx, dy, dz, capped); }
    public static TextureMapping CreateBoxMapping(Plane plane, Interval dx, Interval dy, Interval dz, bool capped) { return Primitive(TextureMappingType.BoxMapping, plane, dx, dy, dz, capped); }
    public static TextureMapping CreateCylinderMapping(Cylinder cylinder, bool capped)
    {
      double r = cylinder.Radius;
      return Primitive(TextureMappingType.CylinderMapping, cylinder.BasePlane, new Interval(-r, r), new Interval(-r, r), new Interval(cylinder.Height1, cylinder.Height2), capped);
    }
    public static TextureMapping CreateSphereMapping(Sphere sphere)
    {
      double r = sphere.Radius;
      return Primitive(TextureMappingType.SphereMapping, sphere.EquatorialPlane, new Interval(-r, r), new Interval(-r, r), new Interval(-r, r), false);
    }
    public static TextureMapping CreateOcsMapping(Plane plane) { var t = Primitive(TextureMappingType.OcsMapping, plane, new Interval(0, 1), new Interval(0, 1), new Interval(0, 1), false); t.m_offset = plane.Origin; return t; }
    public static TextureMapping CreateCustomMeshMapping(Mesh mesh)
    {
      if (mesh == null) return null;
      return new TextureMapping(TextureMappingType.MeshMappingPrimitive) { m_mesh = (Mesh)mesh.Duplicate() };
    }
    Transform m_primitive = Transform.Unset;
    /// <summary>The primitive's placement; from the offset, size and rotation unless set.</summary>
    public Transform PrimitiveTransform
    {
      get
      {
        if (m_primitive.IsValid) return m_primitive;
        return Transform.TextureMapping(new Vector3d(m_offset.X, m_offset.Y, m_offset.Z), m_size, new Vector3d(RhinoMath.ToRadians(m_rotation.X), RhinoMath.ToRadians(m_rotation.Y), RhinoMath.ToRadians(m_rotation.Z)));
      }
      set { m_primitive = value; }
    }
    public bool TryGetMappingMesh(out Mesh mesh) { mesh = (Mesh)m_mesh?.Duplicate(); return mesh != null; }

    /// <summary>The primitive placement (offset, size, rotation in degrees) after the transform, and the UVW shift, repeat and rotation.</summary>
    public void Decompose(Transform xform, out Point3d offset, out Vector3d size, out Vector3d rotation, out Vector3d uvwShift, out Vector3d uvwRepeat, out Vector3d uvwRotation)
    {
      offset = xform * m_offset; size = m_size; rotation = m_rotation;
      uvwShift = m_uvw_shift; uvwRepeat = m_uvw_repeat; uvwRotation = m_uvw_rotation;
    }
    public void Decompose(Transform xform, out Vector3d offset, out Vector3d size, out Vector3d rotation, out Vector3d uvwShift, out Vector3d uvwRepeat, out Vector3d uvwRotation)
    {
      Decompose(xform, out Point3d p, out size, out rotation, out uvwShift, out uvwRepeat, out uvwRotation);
      offset = new Vector3d(p.X, p.Y, p.Z);
    }
    public void SetUvw(Vector3d shift, Vector3d repeat, Vector3d rotationDegrees) { m_uvw_shift = shift; m_uvw_repeat = repeat; m_uvw_rotation = rotationDegrees; }
    /// <summary>Scale by repeat, rotate about W, then shift.</summary>
    Transform m_uvw = Transform.Unset;
    public Transform UvwTransform
    {
      set { m_uvw = value; }
      get
      {
        if (m_uvw.IsValid) return m_uvw;
        var s = Transform.Scale(Plane.WorldXY, m_uvw_repeat.X, m_uvw_repeat.Y, m_uvw_repeat.Z);
        var r = Transform.Rotation(RhinoMath.ToRadians(m_uvw_rotation.Z), Vector3d.ZAxis, Point3d.Origin);
        return Transform.Translation(m_uvw_shift) * r * s;
      }
    }
    /// <summary>The texture coordinate of a point with its normal: the point taken into the primitive's unit space
    /// (centred on its offset), then plane (x, y), box (the side facing the normal most), cylinder (angle, height),
    /// sphere (longitude, latitude) or custom mesh (the mesh's coordinates at its closest point), then the UVW
    /// transform. Zero when the mapping evaluates no points (surface parameters: the mesh's own coordinates).</summary>
    public int Evaluate(Point3d p, Vector3d n, out Point3d t)
    {
      t = Point3d.Unset;
      Point3d q;
      if (MappingType == TextureMappingType.MeshMappingPrimitive)
      {
        var mp = m_mesh?.ClosestMeshPoint(p, 0);
        if (mp == null || m_mesh.TextureCoordinates.Count != m_mesh.Vertices.Count) return 0;
        var f = m_mesh.Faces[mp.FaceIndex];
        Point2f a = m_mesh.TextureCoordinates[f.A], b = m_mesh.TextureCoordinates[f.B], c = m_mesh.TextureCoordinates[f.C], d = m_mesh.TextureCoordinates[f.D];
        q = new Point3d(a.X * mp.T[0] + b.X * mp.T[1] + c.X * mp.T[2] + d.X * mp.T[3], a.Y * mp.T[0] + b.Y * mp.T[1] + c.Y * mp.T[2] + d.Y * mp.T[3], 0);
      }
      else
      {
        if (!PrimitiveTransform.TryGetInverse(out var inverse)) return 0;
        var l = inverse * p;
        var ln = inverse * n;
        // Capped, TextureSpace and Projection are never read in this stub's evaluation, whereas
        // the host's mapping uses them to project cap faces, to lay out a divided texture, and to
        // choose between ray and closest-point projection.
        switch (MappingType)
        {
          case TextureMappingType.PlaneMapping:
          case TextureMappingType.OcsMapping:
            q = new Point3d(l.X + 0.5, l.Y + 0.5, l.Z + 0.5); break;
          case TextureMappingType.BoxMapping:
            {
              double ax = Math.Abs(ln.X), ay = Math.Abs(ln.Y), az = Math.Abs(ln.Z);
              if (az >= ax && az >= ay) q = new Point3d(l.X + 0.5, l.Y + 0.5, 0);
              else if (ax >= ay) q = new Point3d(l.Y + 0.5, l.Z + 0.5, 0);
              else q = new Point3d(l.X + 0.5, l.Z + 0.5, 0);
              break;
            }
          case TextureMappingType.CylinderMapping:
            q = new Point3d(Math.Atan2(l.Y, l.X) / (2 * Math.PI) + 0.5, l.Z, 0); break;
          case TextureMappingType.SphereMapping:
            {
              double r = Math.Sqrt(l.X * l.X + l.Y * l.Y + l.Z * l.Z);
              q = new Point3d(Math.Atan2(l.Y, l.X) / (2 * Math.PI) + 0.5, r > 0 ? Math.Asin(Math.Max(-1, Math.Min(1, l.Z / r))) / Math.PI + 0.5 : 0.5, 0);
              break;
            }
          default: return 0;
        }
      }
      t = UvwTransform * q;
      return 1;
    }
    public TextureMapping Duplicate() { var t = (TextureMapping)MemberwiseClone(); t.m_mesh = (Mesh)m_mesh?.Duplicate(); return t; }
  }
}
