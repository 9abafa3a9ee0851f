// Stand-in for the host's deviation measured in one direction, from one brep to the other.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public class BrepDeviationMeasure
  {
    internal BrepDeviationMeasure(IList<BrepDeviationSample> samples, BrepDeviationSample maximum, Mesh mesh, IList<double> vertexDeviations)
    {
      Samples = samples;
      Maximum = maximum;
      Mesh = mesh;
      VertexDeviations = vertexDeviations;
    }

    /// <summary>Every sample, when they were asked to be kept; otherwise empty.</summary>
    public IList<BrepDeviationSample> Samples { get; }
    /// <summary>The sample farthest from its counterpart; its deviation is NaN when no sample found one.</summary>
    public BrepDeviationSample Maximum { get; }
    /// <summary>The measured brep as a mesh, when a sample mesh was asked for.</summary>
    public Mesh Mesh { get; }
    /// <summary>One deviation per vertex of <see cref="Mesh"/>.</summary>
    public IList<double> VertexDeviations { get; }
  }
}
