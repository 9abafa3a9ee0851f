// Stand-in for the host's geometry base: holds user strings and answers its bounding box and transforms.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace Rhino.Geometry
{
  [Serializable]
  public abstract class GeometryBase : Runtime.CommonObject
  {
    Dictionary<string, string> m_user_strings = new Dictionary<string, string>();

    public abstract DocObjects.ObjectType ObjectType { get; }

    /// <summary>The points that define the geometry, used for bounding boxes and transforms.</summary>
    internal virtual IEnumerable<Point3d> DefiningPoints() { yield break; }
    internal virtual void ApplyTransform(Transform xform) { }
    internal virtual GeometryBase DuplicateShallowCopy() { return (GeometryBase)MemberwiseClone(); }
    /// <summary>The geometry's "native pointer": a handle to it (see Runtime.Interop).</summary>
    internal IntPtr ConstPointer() { return Runtime.Interop.NativeGeometryConstPointer(this); }

    public virtual bool Transform(Transform xform)
    {
      if (!xform.IsValid) return false;
      ApplyTransform(xform);
      return true;
    }
    public bool Translate(Vector3d translationVector) { return Transform(Geometry.Transform.Translation(translationVector)); }
    public bool Translate(double x, double y, double z) { return Translate(new Vector3d(x, y, z)); }
    public bool Scale(double scaleFactor) { return Transform(Geometry.Transform.Scale(Point3d.Origin, scaleFactor)); }
    public bool Rotate(double angleRadians, Vector3d rotationAxis, Point3d rotationCenter)
    {
      return Transform(Geometry.Transform.Rotation(angleRadians, rotationAxis, rotationCenter));
    }

    /// <summary>The points whose box is the geometry's own (accurate) box: the defining points, unless these lie off the geometry.</summary>
    internal virtual IEnumerable<Point3d> AccuratePoints() { return DefiningPoints(); }
    public BoundingBox GetBoundingBox(bool accurate) { return new BoundingBox(accurate ? AccuratePoints() : DefiningPoints()); }
    public BoundingBox GetBoundingBox(Transform xform) { return new BoundingBox(DefiningPoints(), xform); }
    public BoundingBox GetBoundingBox(Plane plane)
    {
      return new BoundingBox(DefiningPoints(), Geometry.Transform.ChangeBasis(Plane.WorldXY, plane));
    }
    public BoundingBox GetBoundingBox(Plane plane, out Box worldBox)
    {
      var bb = GetBoundingBox(plane);
      worldBox = new Box(plane, new Interval(bb.Min.X, bb.Max.X), new Interval(bb.Min.Y, bb.Max.Y), new Interval(bb.Min.Z, bb.Max.Z));
      return bb;
    }

    public virtual GeometryBase Duplicate()
    {
      var copy = DuplicateShallowCopy();
      copy.m_user_strings = new Dictionary<string, string>();
      foreach (var kv in m_user_strings) copy.m_user_strings[kv.Key] = kv.Value;
      return copy;
    }

    public GeometryBase DuplicateShallow() { return DuplicateShallowCopy(); }
    /// <summary>The geometry a native pointer (a handle from the host's native calls) stands for; the parent is not used here.</summary>
    public static GeometryBase CreateGeometryHelper(IntPtr pGeometry, object parent)
    {
      return Runtime.Interop.CreateFromNativePointer(pGeometry);
    }
    /// <summary>True when both are the same kind of geometry with the same defining points.</summary>
    public static bool GeometryEquals(GeometryBase first, GeometryBase second)
    {
      if (ReferenceEquals(first, second)) return true;
      if (first == null || second == null || first.GetType() != second.GetType()) return false;
      return System.Linq.Enumerable.SequenceEqual(first.DefiningPoints(), second.DefiningPoints());
    }
    /// <summary>True when both are the one same piece of geometry.</summary>
    public static bool GeometryReferenceEquals(GeometryBase first, GeometryBase second) { return ReferenceEquals(first, second); }
    public virtual bool HasBrepForm => false;
    public bool IsDeformable => true;
    public bool MakeDeformable() { return true; }

    public bool SetUserString(string key, string value)
    {
      if (value == null) m_user_strings.Remove(key); else m_user_strings[key] = value;
      return true;
    }
    public string GetUserString(string key) { m_user_strings.TryGetValue(key, out var v); return v; }
    public int UserStringCount => m_user_strings.Count;
    public NameValueCollection GetUserStrings()
    {
      var c = new NameValueCollection();
      foreach (var kv in m_user_strings) c.Add(kv.Key, kv.Value);
      return c;
    }
    public bool DeleteUserString(string key) { return m_user_strings.Remove(key); }
    public void DeleteAllUserStrings() { m_user_strings.Clear(); }
  }
}
