// Stand-in for the host's list of points.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Collections
{
  /// <summary>
  /// Unlike RhinoCommon's, this derives from List&lt;Point3d&gt;, not RhinoList&lt;Point3d&gt;, so
  /// it cannot stand where a RhinoList is expected.
  /// </summary>
  [Serializable]
  public class Point3dList : List<Point3d>
  {
    public Point3dList() { }
    public Point3dList(int initialCapacity) : base(initialCapacity) { }
    public Point3dList(IEnumerable<Point3d> collection) : base(collection) { }
    public Point3dList(params Point3d[] initialPoints) : base(initialPoints) { }
    public BoundingBox BoundingBox => new BoundingBox(this);
    public Point3d First => Count > 0 ? this[0] : Point3d.Unset;
    public Point3d Last => Count > 0 ? this[Count - 1] : Point3d.Unset;
    public void Add(double x, double y, double z) { Add(new Point3d(x, y, z)); }
    public int ClosestIndex(Point3d testPoint) { return ClosestIndexInList(this, testPoint); }
    public static int ClosestIndexInList(IList<Point3d> list, Point3d testPoint)
    {
      int best = -1; double d = double.MaxValue;
      for (int i = 0; i < list.Count; i++)
      {
        double di = list[i].DistanceToSquared(testPoint);
        if (di < d) { d = di; best = i; }
      }
      return best;
    }
    public static Point3d ClosestPointInList(IList<Point3d> list, Point3d testPoint)
    {
      int i = ClosestIndexInList(list, testPoint);
      return i < 0 ? Point3d.Unset : list[i];
    }
  }
}
