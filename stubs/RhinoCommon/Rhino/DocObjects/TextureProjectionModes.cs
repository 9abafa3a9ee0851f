// Stand-in for the host's projection modes of a material's texture.
namespace Rhino.DocObjects
{
  public enum TextureProjectionModes
  {
    /// <summary>Through the object's texture mapping on the texture's channel.</summary>
    MappingChannel = 0,
    /// <summary>World coordinates, planar.</summary>
    WCS = 1,
    /// <summary>World coordinates, box-style.</summary>
    WCSBox = 2,
    /// <summary>Object coordinates (no world projection).</summary>
    Object = 3,
  }
}
