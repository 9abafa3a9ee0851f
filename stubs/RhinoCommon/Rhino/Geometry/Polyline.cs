// Stand-in for the host's polyline (a list of points): real arithmetic.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class Polyline : Rhino.Collections.Point3dList
  {
    public Polyline() { }
    public Polyline(int initialCapacity) : base(initialCapacity) { }
    public Polyline(IEnumerable<Point3d> collection) : base(collection) { }

    /// <summary>
    /// Only the point count is checked here, unlike RhinoCommon, which also counts a polyline with
    /// invalid points or zero-length segments as not valid.
    /// </summary>
    public bool IsValid => Count >= 2 && SegmentCount > 0;
    public bool IsClosed => Count >= 3 && this[0] == this[Count - 1];
    public int SegmentCount => Math.Max(0, Count - 1);
    public double Length
    {
      get
      {
        double len = 0;
        for (int i = 1; i < Count; i++) len += this[i - 1].DistanceTo(this[i]);
        return len;
      }
    }
    public Point3d PointAt(double t)
    {
      if (Count == 0) return Point3d.Unset;
      int i = (int)Math.Floor(t);
      if (i < 0) return this[0];
      if (i >= Count - 1) return this[Count - 1];
      return Point3d.Interpolate(this[i], this[i + 1], t - i);
    }
    public Line SegmentAt(int index) { return new Line(this[index], this[index + 1]); }
    /// <summary>Drops the points between segments that run on within angleTolerance (also the seam of a
    /// closed polyline when includeSeam); returns how many points were removed.</summary>
    public int MergeColinearSegments(double angleTolerance, bool includeSeam)
    {
      int removed = 0;
      bool Straight(Point3d a, Point3d b, Point3d c) { return Vector3d.VectorAngle(b - a, c - b) <= angleTolerance; }
      for (int i = 1; i < Count - 1; )
      {
        if (Straight(this[i - 1], this[i], this[i + 1])) { RemoveAt(i); removed++; }
        else i++;
      }
      if (includeSeam && IsClosed && Count > 4 && Straight(this[Count - 2], this[0], this[1]))
      {
        RemoveAt(0); this[Count - 1] = this[0]; removed++;
      }
      return removed;
    }
    public Line[] GetSegments()
    {
      // With fewer than two points this stub returns an empty array, while RhinoCommon returns
      // null.
      var lines = new Line[SegmentCount];
      for (int i = 0; i < lines.Length; i++) lines[i] = SegmentAt(i);
      return lines;
    }
    /// <summary>
    /// Averages the vertices, counting the closing point of a closed polyline once, unlike
    /// RhinoCommon, which averages segment midpoints weighted by segment length.
    /// </summary>
    public Point3d CenterPoint()
    {
      if (Count == 0) return Point3d.Unset;
      var c = new Point3d();
      int n = IsClosed ? Count - 1 : Count;
      for (int i = 0; i < n; i++) c += this[i];
      return c / n;
    }
    public int DeleteShortSegments(double tolerance)
    {
      int removed = 0;
      for (int i = Count - 1; i > 0; i--)
        if (this[i].DistanceTo(this[i - 1]) <= tolerance) { RemoveAt(i); removed++; }
      return removed;
    }
    /// <summary>Removes points that lie within the tolerance of the line through their neighbours (Douglas-Peucker); returns how many were removed.</summary>
    public int ReduceSegments(double tolerance)
    {
      if (Count < 3) return 0;
      var keep = new bool[Count];
      keep[0] = keep[Count - 1] = true;
      var stack = new System.Collections.Generic.Stack<(int, int)>();
      stack.Push((0, Count - 1));
      while (stack.Count > 0)
      {
        var (a, b) = stack.Pop();
        double max = -1; int index = -1;
        var line = new Line(this[a], this[b]);
        for (int i = a + 1; i < b; i++)
        {
          double d = line.Length > 0 ? line.DistanceTo(this[i], true) : this[i].DistanceTo(this[a]);
          if (d > max) { max = d; index = i; }
        }
        if (index >= 0 && max > tolerance) { keep[index] = true; stack.Push((a, index)); stack.Push((index, b)); }
      }
      int removed = 0;
      for (int i = Count - 1; i >= 0; i--) if (!keep[i]) { RemoveAt(i); removed++; }
      return removed;
    }
    public void Transform(Transform xform)
    {
      for (int i = 0; i < Count; i++) this[i] = xform * this[i];
    }
    /// <summary>Moves each inner vertex the amount towards the midpoint of its neighbours (ends stay unless closed).</summary>
    public bool Smooth(double amount)
    {
      if (Count < 3) return false;
      bool closed = IsClosed;
      var old = new List<Point3d>(this);
      int last = closed ? Count - 1 : Count - 1;
      for (int i = 0; i < Count; i++)
      {
        Point3d prev, next;
        if (i == 0 || i == Count - 1)
        {
          if (!closed) continue;
          prev = old[Count - 2]; next = old[1];
        }
        else { prev = old[i - 1]; next = old[i + 1]; }
        var mid = 0.5 * (prev + next);
        var p = old[i];
        this[i] = new Point3d(p.X + amount * (mid.X - p.X), p.Y + amount * (mid.Y - p.Y), p.Z + amount * (mid.Z - p.Z));
      }
      return true;
    }
    /// <summary>The parameter (segment index plus fraction) of the closest point.</summary>
    public double ClosestParameter(Point3d testPoint)
    {
      double best = double.MaxValue, bestT = 0;
      for (int i = 0; i + 1 < Count; i++)
      {
        var l = new Line(this[i], this[i + 1]);
        double t = Math.Max(0, Math.Min(1, l.ClosestParameter(testPoint)));
        double d = l.PointAt(t).DistanceTo(testPoint);
        if (d < best) { best = d; bestT = i + t; }
      }
      return bestT;
    }
    public Point3d ClosestPoint(Point3d testPoint) { return PointAt(ClosestParameter(testPoint)); }
    /// <summary>Splits at vertices where the direction turns by more than the angle.</summary>
    public Polyline[] BreakAtAngles(double angle)
    {
      var result = new List<Polyline>();
      if (Count < 2) return result.ToArray();
      var current = new Polyline { this[0] };
      for (int i = 1; i < Count; i++)
      {
        current.Add(this[i]);
        if (i + 1 < Count)
        {
          var a = this[i] - this[i - 1]; var b = this[i + 1] - this[i];
          if (a.Length > 0 && b.Length > 0 && Vector3d.VectorAngle(a, b) > angle) { result.Add(current); current = new Polyline { this[i] }; }
        }
      }
      result.Add(current);
      return result.ToArray();
    }
    public PolylineCurve ToPolylineCurve() { return new PolylineCurve(this); }
    public NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromPolyline(this); }
    public Polyline Duplicate() { return new Polyline(this); }
    public static Polyline CreateInscribedPolygon(Circle circle, int sideCount)
    {
      var pl = new Polyline(sideCount + 1);
      for (int i = 0; i < sideCount; i++) pl.Add(circle.PointAt(2 * Math.PI * i / sideCount));
      pl.Add(pl[0]);
      return pl;
    }
    public static Polyline CreateCircumscribedPolygon(Circle circle, int sideCount)
    {
      var r = circle.Radius / Math.Cos(Math.PI / sideCount);
      return CreateInscribedPolygon(new Circle(circle.Plane, r), sideCount);
    }
  }
}
