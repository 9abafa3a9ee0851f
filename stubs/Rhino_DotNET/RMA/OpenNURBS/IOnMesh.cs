// Stand-in for the older host API's read-only mesh.
namespace RMA.OpenNURBS
{
  public interface IOnMesh : IOnGeometry
  {
    OnMesh Duplicate();
    bool HasVertexColors();
  }
}
