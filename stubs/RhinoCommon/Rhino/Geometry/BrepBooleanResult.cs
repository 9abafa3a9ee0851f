// Stand-in for one result of the host's solid Boolean, with the inputs it came from.
using System;

namespace Rhino.Geometry
{
  public class BrepBooleanResult
  {
    internal BrepBooleanResult(Brep brep, BrepBooleanOutcome outcome, int[] firstSetIndices, int[] secondSetIndices)
    {
      Brep = brep; Outcome = outcome; FirstSetIndices = firstSetIndices; SecondSetIndices = secondSetIndices;
    }
    public Brep Brep { get; }
    public BrepBooleanOutcome Outcome { get; }
    /// <summary>The inputs of the first set (or of the union) that this result is made of, ascending.</summary>
    public int[] FirstSetIndices { get; }
    /// <summary>The inputs of the second set that changed this result, ascending.</summary>
    public int[] SecondSetIndices { get; }
    public bool Success => Brep != null;
    /// <summary>Points where the result is open, where faces met badly, or where an edge has more than two faces: the stand-in's results are closed polygon shells, so none.</summary>
    public Point3d[] NakedEdgePoints { get; } = new Point3d[0];
    public Point3d[] BadIntersectionPoints { get; } = new Point3d[0];
    public Point3d[] NonManifoldEdgePoints { get; } = new Point3d[0];
  }
}
