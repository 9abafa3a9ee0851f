// Stand-in for the host's package manager settings: the package sources, none by default.
namespace Rhino.ApplicationSettings
{
  public static class PackageManagerSettings
  {
    /// <summary>Semicolon-separated package source addresses.</summary>
    public static string Sources { get; set; } = string.Empty;
  }
}
