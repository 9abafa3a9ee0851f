// Stand-in for one version of a package as the package manager client describes it (Yak.Version).
using System;

namespace Yak
{
  public class Version
  {
    public string Name { get; set; }
    public string Number { get; set; }
    public bool Prerelease => Helpers.VersionNumber.TryParse(Number, out var n) && n.Prerelease.Length > 0;
    public string Authors { get; set; } = string.Empty;
    public string Description { get; set; }
    public string HomepageUrl { get; set; }
    public DateTime CreatedAt { get; set; }
    public string IconUrl { get; set; }
    /// <summary>The icon file named by the manifest, relative to InstallPath.</summary>
    public string Icon { get; set; }
    /// <summary>The folder the version is installed in; null when not installed.</summary>
    public string InstallPath { get; set; }
    public Distribution[] Distributions { get; set; } = { new Distribution() };
  }
}
