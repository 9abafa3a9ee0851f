/*
 * Wraps a RhinoCommon MeshCheckParameters so that mesh checks can be switched on or off and their
 * counts read through a flat set of properties. Each CheckFor property reads and writes one flag
 * on the wrapped parameters, and each Total count reads one count field from them. The object owns
 * no copy of the results: it reports whatever the wrapped parameters hold when a property is read.
 * DistanceToCheck is the only value kept on the object itself rather than in the parameters.
 */
using Rhino;
using Rhino.Geometry;

namespace Commands.Commands
{
  public class CRhCheckMeshOutput
  {
    /// <summary>
    /// Shared backing store for every flag and count below; starts as the library defaults and is
    /// replaced as a whole by the one-argument constructor.
    /// </summary>
    public MeshCheckParameters MeshCheckParameters = MeshCheckParameters.Defaults();
    public bool AbbreviatedVersion { get; set; }
    /// <summary>
    /// Exposes the library's CheckForBadNormals flag under this name, so code setting this property
    /// turns on the bad-normal check.
    /// </summary>
    public bool CheckForBogusNormals
    {
      get { return MeshCheckParameters.CheckForBadNormals; }
      set
      {
        MeshCheckParameters.CheckForBadNormals = value;
      }
    }
    public bool CheckForDegenerateFaces
    {
      get { return MeshCheckParameters.CheckForDegenerateFaces; }
      set { MeshCheckParameters.CheckForDegenerateFaces = value; }
    }
    /// <summary>
    /// Maps to the parameters' CheckForInvalidNgons flag; TotalInvalidNgonCt reads the matching
    /// count.
    /// </summary>
    public bool CheckForDegenerateNgons
    {
      get { return MeshCheckParameters.CheckForInvalidNgons; }
      set
      {
        MeshCheckParameters.CheckForInvalidNgons = value;
      }
    }
    public bool CheckForDisjointMeshes
    {
      get { return MeshCheckParameters.CheckForDisjointMeshes; }
      set { MeshCheckParameters.CheckForDisjointMeshes = value; }
    }
    public bool CheckForDuplicateFaces
    {
      get { return MeshCheckParameters.CheckForDuplicateFaces; }
      set
      {
        MeshCheckParameters.CheckForDuplicateFaces = value;
      }
    }
    public bool CheckForExtremelyShortEdges
    {
      get { return MeshCheckParameters.CheckForExtremelyShortEdges; }
      set { MeshCheckParameters.CheckForExtremelyShortEdges = value; }
    }
    public bool CheckForNakedEdges
    {
      get { return MeshCheckParameters.CheckForNakedEdges; }
      set { MeshCheckParameters.CheckForNakedEdges = value; }
    }
    public bool CheckForNonManifoldEdges
    {
      get { return MeshCheckParameters.CheckForNonManifoldEdges; }
      set
      {
        MeshCheckParameters.CheckForNonManifoldEdges = value;
      }
    }
    public bool CheckForRandomFaceNormals
    {
      get { return MeshCheckParameters.CheckForRandomFaceNormals; }
      set { MeshCheckParameters.CheckForRandomFaceNormals = value; }
    }
    public bool CheckForSelfIntersection
    {
      get { return MeshCheckParameters.CheckForSelfIntersection; }
      set
      {
        MeshCheckParameters.CheckForSelfIntersection = value;
      }
    }
    public bool CheckForUnusedVertices
    {
      get { return MeshCheckParameters.CheckForUnusedVertices; }
      set { MeshCheckParameters.CheckForUnusedVertices = value; }
    }
    /// <summary>
    /// Not part of MeshCheckParameters, so replacing the parameters through the constructor leaves
    /// this value unchanged; it starts at RhinoMath.ZeroTolerance.
    /// </summary>
    public double DistanceToCheck { get; set; } = RhinoMath.ZeroTolerance;
    /// <summary>
    /// The counts are read live from the wrapped parameters on every access, so they change
    /// whenever those parameters do.
    /// </summary>
    public int TotalClashingPairsCt { get { return MeshCheckParameters.SelfIntersectingPairsCount; } }
    public int TotalDegenerateFaceCt { get { return MeshCheckParameters.DegenerateFaceCount; } }
    public int TotalDisjointMeshCt { get { return MeshCheckParameters.DisjointMeshCount; } }
    public int TotalDuplicateFaceCt { get { return MeshCheckParameters.DuplicateFaceCount; } }
    public int TotalExtremelyShortEdgesCt { get { return MeshCheckParameters.ExtremelyShortEdgeCount; } }
    public int TotalInvalidNgonCt { get { return MeshCheckParameters.InvalidNgonCount; } }
    public int TotalNakedEdgeCt { get { return MeshCheckParameters.NakedEdgeCount; } }
    public int TotalNonManifoldEdgeCt { get { return MeshCheckParameters.NonManifoldEdgeCount; } }
    public int TotalNotUnitVectorNormalCt { get { return MeshCheckParameters.NonUnitVectorNormalCount; } }
    public int TotalRandomFaceNormalCt { get { return MeshCheckParameters.RandomFaceNormalCount; } }
    public int TotalUnusedVertexCt { get { return MeshCheckParameters.UnusedVertexCount; } }
    public int TotalVertexFaceNormalDifferCt { get { return MeshCheckParameters.VertexFaceNormalsDifferCount; } }
    public int TotalZeroLengthNormalCt { get { return MeshCheckParameters.ZeroLengthNormalCount; } }

    /// <summary>
    /// Uses the caller's parameters in place of the defaults, so the flags and counts read back are
    /// the caller's values.
    /// </summary>
    public CRhCheckMeshOutput(MeshCheckParameters mcp) :base()
    {
      MeshCheckParameters = mcp;
    }

    /// <summary>
    /// Leaves the field at MeshCheckParameters.Defaults().
    /// </summary>
    public CRhCheckMeshOutput() :base()
    {

    }


  }
}
