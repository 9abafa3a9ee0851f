// Stand-in for the package manager client's semantic version number (Yak.Helpers.VersionNumber).
using System;
using System.Text.RegularExpressions;

namespace Yak.Helpers
{
  /// <summary>
  /// A version "major.minor.patch[-prerelease][+build]", or the four-part form
  /// "major.minor.patch.build"; missing parts are 0.
  /// </summary>
  public sealed class VersionNumber : IComparable<VersionNumber>
  {
    static readonly Regex s_parser = new Regex(@"^\s*(?<major>\d+)(\.(?<minor>\d+))?(\.(?<patch>\d+))?(\.(?<build4>\d+))?(-(?<pre>[0-9A-Za-z.-]+))?(\+(?<build>\d+))?\s*$");

    public int Major { get; private set; }
    public int Minor { get; private set; }
    public int Patch { get; private set; }
    public string Prerelease { get; private set; } = string.Empty;
    public int Build { get; private set; }
    public bool IsPrerelease => Prerelease.Length > 0;

    public static bool TryParse(string text, out VersionNumber version)
    {
      version = null;
      var match = s_parser.Match(text ?? string.Empty);
      if (!match.Success)
        return false;

      int Part(string name) => match.Groups[name].Success ? int.Parse(match.Groups[name].Value) : 0;
      version = new VersionNumber
      {
        Major = Part("major"),
        Minor = Part("minor"),
        Patch = Part("patch"),
        Prerelease = match.Groups["pre"].Success ? match.Groups["pre"].Value : string.Empty,
        Build = match.Groups["build"].Success ? Part("build") : Part("build4"),
      };
      return true;
    }

    /// <summary>
    /// Orders by major, minor and patch; a prerelease comes before its release.
    /// </summary>
    public int CompareTo(VersionNumber other)
    {
      if (other is null) return 1;
      int c = Major.CompareTo(other.Major);
      if (c == 0) c = Minor.CompareTo(other.Minor);
      if (c == 0) c = Patch.CompareTo(other.Patch);
      if (c == 0 && Prerelease != other.Prerelease)
        c = Prerelease.Length == 0 ? 1 : other.Prerelease.Length == 0 ? -1 : string.CompareOrdinal(Prerelease, other.Prerelease);
      return c;
    }

    public override string ToString()
      => $"{Major}.{Minor}.{Patch}" + (Prerelease.Length > 0 ? "-" + Prerelease : string.Empty) + (Build > 0 ? "+" + Build : string.Empty);
  }
}
