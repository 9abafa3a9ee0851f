// Stand-in for the host's ways an environment texture is mapped around the scene.
namespace Rhino.Render
{
  public enum TextureEnvironmentMappingMode
  {
    Automatic = 0,
    Spherical = 1,
    EnvironmentMap = 2,
    Box = 3,
    None = 4,
    LightProbe = 5,
    Cube = 6,
    VerticalCrossCube = 7,
    HorizontalCrossCube = 8,
    Hemispherical = 9,
    /// <summary>Other names of the same modes.</summary>
    Sphere = Spherical,
    VerticalCross = VerticalCrossCube,
    HorizontalCross = HorizontalCrossCube
  }
}
