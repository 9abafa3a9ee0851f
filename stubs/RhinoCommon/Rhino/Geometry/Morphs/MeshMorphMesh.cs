// Stand-in for the host's mesh-by-cage morph: the mesh's vertex weights on the cage are kept for later targets.
namespace Rhino.Geometry.Morphs
{
  public class MeshMorphMesh
  {
    readonly double[][] m_weights;

    public MeshMorphMesh(Mesh referenceMesh, Mesh meshToMorph)
    {
      var verts = meshToMorph.Vertices.ToPoint3dArray();
      m_weights = new double[verts.Length][];
      for (int i = 0; i < verts.Length; i++)
        m_weights[i] = MeshCageMorph.Weights(referenceMesh, verts[i]);
    }

    /// <summary>The mesh with its vertices moved to the target cage's vertices, written to result.</summary>
    public bool Apply(Point3d[] targetVertices, Mesh meshToMorph, Mesh result)
    {
      if (meshToMorph.Vertices.Count != m_weights.Length)
        return false;
      result.CopyFrom(meshToMorph);
      for (int i = 0; i < m_weights.Length; i++)
      {
        var p = Point3d.Origin;
        for (int j = 0; j < targetVertices.Length && j < m_weights[i].Length; j++)
          p += targetVertices[j] * m_weights[i][j];
        result.Vertices.SetVertex(i, p);
      }
      return true;
    }
  }
}
