// Stand-in for the host's mesh check settings: what Mesh.Check looks for, and the counts it finds.
namespace Rhino.Geometry
{
  public struct MeshCheckParameters
  {
    /// <summary>Every check on but the slow self-intersection test; all counts zero.</summary>
    public static MeshCheckParameters Defaults()
    {
      return new MeshCheckParameters
      {
        CheckForBadNormals = true, CheckForDegenerateFaces = true, CheckForDisjointMeshes = true, CheckForDuplicateFaces = true,
        CheckForExtremelyShortEdges = true, CheckForInvalidNgons = true, CheckForNakedEdges = true, CheckForNonManifoldEdges = true,
        CheckForRandomFaceNormals = true, CheckForSelfIntersection = false, CheckForUnusedVertices = true,
      };
    }

    public bool CheckForBadNormals { get; set; }
    public bool CheckForDegenerateFaces { get; set; }
    public bool CheckForDisjointMeshes { get; set; }
    public bool CheckForDuplicateFaces { get; set; }
    public bool CheckForExtremelyShortEdges { get; set; }
    public bool CheckForInvalidNgons { get; set; }
    public bool CheckForNakedEdges { get; set; }
    public bool CheckForNonManifoldEdges { get; set; }
    public bool CheckForRandomFaceNormals { get; set; }
    public bool CheckForSelfIntersection { get; set; }
    public bool CheckForUnusedVertices { get; set; }

    public int DegenerateFaceCount { get; set; }
    public int DisjointMeshCount { get; set; }
    public int DuplicateFaceCount { get; set; }
    public int ExtremelyShortEdgeCount { get; set; }
    public int InvalidNgonCount { get; set; }
    public int NakedEdgeCount { get; set; }
    public int NonManifoldEdgeCount { get; set; }
    public int NonUnitVectorNormalCount { get; set; }
    public int RandomFaceNormalCount { get; set; }
    public int SelfIntersectingPairsCount { get; set; }
    public int UnusedVertexCount { get; set; }
    public int VertexFaceNormalsDifferCount { get; set; }
    public int ZeroLengthNormalCount { get; set; }
  }
}
