// Stand-in for one version of a package on the package server.
namespace Yak
{
  public class PackageVersion
  {
    public string Name { get; set; }
    public string Version { get; set; }
  }
}
