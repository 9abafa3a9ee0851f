// Stand-in for the host's quad remesher, an engine not stood in: it makes no mesh.
namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>The quad remesh of the brep; the remeshing engine is not stood in, so null (no mesh made).</summary>
    public static Mesh QuadRemeshBrep(Brep brep, QuadRemeshParameters parameters) { return null; }
  }
}
