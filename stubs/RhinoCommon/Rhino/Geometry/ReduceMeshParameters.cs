// Stand-in for the host's mesh reduction settings.
using System;
using System.Threading;

namespace Rhino.Geometry
{
  public class ReduceMeshParameters
  {
    /// <summary>The number of triangles the reduction aims for.</summary>
    public int DesiredPolygonCount { get; set; }
    /// <summary>False keeps the shape: only edges among faces of one plane, off the outline, are collapsed.</summary>
    public bool AllowDistortion { get; set; } = true;
    public int Accuracy { get; set; } = 10;
    public bool NormalizeMeshSize { get; set; }
    public CancellationToken CancelToken { get; set; }
    /// <summary>Told the fraction done (0 to 1).</summary>
    public IProgress<double> ProgressReporter { get; set; }
    /// <summary>Vertices (mesh or topology vertices) that stay where they are.</summary>
    public ComponentIndex[] LockedComponents { get; set; }
    /// <summary>One tag per face in; one per face of the result (the tag of the face it came from) out.</summary>
    public int[] FaceTags { get; set; }
  }
}
