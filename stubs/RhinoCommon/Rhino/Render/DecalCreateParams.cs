// Stand-in for the host's description of a decal to create.
using System;
using Rhino.Geometry;

namespace Rhino.Render
{
  public class DecalCreateParams
  {
    public Guid TextureInstanceId { get; set; }
    public DecalMapping DecalMapping { get; set; } = DecalMapping.Planar;
    public Point3d Origin { get; set; } = Point3d.Origin;
    public Vector3d VectorUp { get; set; }
    public Vector3d VectorAcross { get; set; }
    public double Transparency { get; set; }
  }
}
