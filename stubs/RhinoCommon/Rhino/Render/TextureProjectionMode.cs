// Stand-in for the host's texture projection modes.
namespace Rhino.Render
{
  public enum TextureProjectionMode
  {
    MappingChannel = 0,
    View = 1,
    Wcs = 2,
    Emap = 3,
    WcsBox = 4,
    Screen = 5,
    /// <summary>Later names of the same modes.</summary>
    WorldCoordinate = Wcs,
    EnvironmentMap = Emap,
    WorldCoordinateBox = WcsBox
  }
}
