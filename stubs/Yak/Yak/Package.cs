// Stand-in for a package as the package server lists it: its name and latest version.
namespace Yak
{
  public class Package
  {
    public string Name { get; set; }
    public string Version { get; set; }
    public string Description { get; set; }
    public int DownloadCount { get; set; }
    /// <summary>The installed version as its manifest describes it (set by YakClient.List).</summary>
    public Yak.Version _latest_version;
  }
}
