// Stand-in for a vertex of the host's boundary representation: a corner shared by face loops.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class BrepVertex : Point
  {
    internal BrepVertex(Brep brep, int index, Point3d location) : base(location) { Brep = brep; VertexIndex = index; }
    public Brep Brep { get; }
    public int VertexIndex { get; }
    /// <summary>Indices of the edges that start or end at the vertex.</summary>
    public int[] EdgeIndices()
    {
      var result = new List<int>();
      int i = 0;
      foreach (var edge in Brep.Edges)
      {
        if (edge.PointAtStart.EpsilonEquals(Location, 1e-9) || edge.PointAtEnd.EpsilonEquals(Location, 1e-9)) result.Add(i);
        i++;
      }
      return result.ToArray();
    }
    /// <summary>Two vertex references are the same vertex when they name one index of one brep.</summary>
    public static bool operator ==(BrepVertex a, BrepVertex b) { return ReferenceEquals(a, b) || (!ReferenceEquals(a, null) && !ReferenceEquals(b, null) && a.Brep == b.Brep && a.VertexIndex == b.VertexIndex); }
    public static bool operator !=(BrepVertex a, BrepVertex b) { return !(a == b); }
    public override bool Equals(object obj) { return obj is BrepVertex v && this == v; }
    public override int GetHashCode() { return VertexIndex; }
  }
}
