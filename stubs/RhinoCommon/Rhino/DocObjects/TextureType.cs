// Stand-in for the host's material texture slots.
namespace Rhino.DocObjects
{
  /// <summary>
  /// Bitmap, Diffuse and PBR_BaseColor share the value 1.
  /// </summary>
  public enum TextureType
  {
    None = 0,
    Bitmap = 1,
    Diffuse = 1,
    Bump = 2,
    Transparency = 3,
    Opacity = 3,
    Emap = 86,
    PBR_BaseColor = 1,
    PBR_Subsurface = 10,
    PBR_Metallic = 13,
    PBR_Specular = 14,
    PBR_Roughness = 16,
    PBR_Emission = 24,
    PBR_AmbientOcclusion = 23,
    PBR_Displacement = 25,
    PBR_Clearcoat = 26,
    PBR_ClearcoatRoughness = 27,
    PBR_OpacityIor = 28,
    PBR_Alpha = 29
  }
}
