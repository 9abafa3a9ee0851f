// Stand-in for the host's geometry attribute filter flags.
using System;

namespace Rhino.Input.Custom
{
  [Flags]
  public enum GeometryAttributeFilter
  {
    WireCurve = 1, EdgeCurve = 2, ClosedCurve = 4, OpenCurve = 8, SeamEdge = 0x10, ManifoldEdge = 0x20, NonManifoldEdge = 0x40,
    MatedEdge = 0x70, SurfaceBoundaryEdge = 0x80, TrimmingBoundaryEdge = 0x100, BoundaryEdge = 0x180,
    ClosedSurface = 0x200, OpenSurface = 0x400, TrimmedSurface = 0x800, UntrimmedSurface = 0x1000, SubSurface = 0x2000, TopSurface = 0x4000,
    ManifoldPolysrf = 0x8000, NonManifoldPolysrf = 0x10000, ClosedPolysrf = 0x20000, OpenPolysrf = 0x40000,
    ClosedMesh = 0x80000, OpenMesh = 0x100000, BoundaryInnerLoop = 0x200000, MateInnerLoop = 0x400000, InnerLoop = 0x600000,
    BoundaryOuterLoop = 0x800000, MateOuterLoop = 0x1000000, OuterLoop = 0x1800000, SlitLoop = 0x2000000, AnyLoop = 0x3E00000,
    MeshEdge = 0x4000000,
    AcceptAllAttributes = 0
  }
}
