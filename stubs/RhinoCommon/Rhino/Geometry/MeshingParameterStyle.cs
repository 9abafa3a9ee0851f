// Stand-in for the host's meshing parameter styles.
namespace Rhino.Geometry
{
  public enum MeshingParameterStyle
  {
    None = 0,
    Fast = 1,
    Quality = 2,
    Custom = 9,
    PerObject = 10
  }
}
