// Stand-in for the host's mesh texture coordinate ranges.
namespace Rhino.Geometry
{
  public enum MeshingParameterTextureRange
  {
    Unset = 0,
    UnpackedUnscaledNormalized = 1,
    PackedScaledNormalized = 2
  }
}
