// Stand-in for the host's control point grip of a surface: it names the control point it stands for.
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  internal class SurfaceControlPointGrip : GripObject
  {
    internal SurfaceControlPointGrip(Guid ownerId, int index, int i, int j, Point3d location) : base(ownerId, index, location) { I = i; J = j; }
    internal int I { get; }
    internal int J { get; }
    internal override int GetSurfaceCVIndicesCore(out Tuple<int, int>[] cvIndices) { cvIndices = new[] { Tuple.Create(I, J) }; return 1; }
  }
}
