// Stand-in for the host's general settings: whether solids that are extrusions are made as light-weight extrusions.
namespace Rhino.ApplicationSettings
{
  public static class GeneralSettings
  {
    /// <summary>Make extrusion objects rather than polysurfaces where a command can.</summary>
    public static bool UseExtrusions { get; set; } = true;
  }
}
