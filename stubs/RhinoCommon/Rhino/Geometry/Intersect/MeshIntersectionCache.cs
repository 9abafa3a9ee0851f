// Stand-in for the host's per-mesh cache reused by repeated mesh intersections.
using System;

namespace Rhino.Geometry.Intersect
{
  public class MeshIntersectionCache : IDisposable
  {
    public MeshIntersectionCache() { }
    public void Dispose() { }
  }
}
