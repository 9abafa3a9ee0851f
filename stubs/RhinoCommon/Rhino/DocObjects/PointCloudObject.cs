// Stand-in for the host's point cloud object.
namespace Rhino.DocObjects
{
  public class PointCloudObject : RhinoObject
  {
    internal PointCloudObject() { }
    public Geometry.PointCloud PointCloudGeometry => (Geometry.PointCloud)m_geometry;
    public Geometry.PointCloud DuplicatePointCloudGeometry() { return (Geometry.PointCloud)m_geometry.Duplicate(); }
  }
}
