// Stand-in for the host's modelling aid settings: the mouse pick box.
namespace Rhino.ApplicationSettings
{
  public static class ModelAidSettings
  {
    /// <summary>The radius, in pixels, of the box round the mouse within which picks find objects.</summary>
    public static int MousePickboxRadius { get; set; } = 7;
  }
}
