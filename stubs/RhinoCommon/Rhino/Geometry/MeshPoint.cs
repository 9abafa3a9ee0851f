// Stand-in for a point on the host's mesh: face index and barycentric weights.
namespace Rhino.Geometry
{
  public class MeshPoint
  {
    internal MeshPoint(Mesh mesh, int faceIndex, Point3d point, double[] t) { Mesh = mesh; FaceIndex = faceIndex; Point = point; T = t; }
    public Mesh Mesh { get; }
    public int FaceIndex { get; }
    public Point3d Point { get; }
    public double[] T { get; }
    public ComponentIndex ComponentIndex => new ComponentIndex(ComponentIndexType.MeshFace, FaceIndex);
  }
}
