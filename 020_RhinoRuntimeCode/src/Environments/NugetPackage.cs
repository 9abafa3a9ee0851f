using System.Collections.Generic;
using System.IO;
using System.Linq;
using NuGet.Packaging;
using NuGet.Packaging.Core;
using NuGet.Versioning;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  public class NugetPackage : Package
  {
    /// <summary>
    /// Only Major.Minor.Patch are kept; prerelease labels and a fourth version part are dropped.
    /// </summary>
    NugetPackage(string id, NuGetVersion version) : base(id, new PackageVersion(version.Major, version.Minor, version.Patch)) { }

    public NugetPackage(NuspecReader nuspecReader) : this(nuspecReader.GetId(), nuspecReader.GetVersion())
    {
      Title = nuspecReader.GetTitle();
      Description = nuspecReader.GetDescription();
      Authors = nuspecReader.GetAuthors();
      License = nuspecReader.GetLicenseUrl();
      Copyright = nuspecReader.GetCopyright();
      Tags = nuspecReader.GetTags();
    }

    /// <summary>
    /// Resolves paths against the shared global store.
    /// </summary>
    public IEnumerable<string> GetLibraries()
    {
      return GetLibraries(NugetEnvirons.User.Shared);
    }

    /// <summary>
    /// Reads nuspec to find the expected library names and returns full paths to DLLs.
    /// </summary>
    public IEnumerable<string> GetLibraries(NugetEnviron environ)
    {
      // The folder and archive names use the lower-cased id, e.g. Foo.Bar 1.2.3 maps to
      // foo.bar/1.2.3/foo.bar.1.2.3.nupkg.
      var id = Id.ToLower();
      var pkgPath = Path.Combine(environ.NugetPackagesPath, id, Version.ToString());

      // Get the type of file where the nuget package has is of type .nupkg
      var fileName = Path.Combine(pkgPath, $"{id}.{Version}.nupkg");

      // Get all the libraries in the nuget package
      List<FrameworkSpecificGroup> libGroups;
      using (var reader = new PackageArchiveReader(fileName))
        libGroups = reader.GetLibItems().ToList();

      // Find the framework group that is compatible with processing code
      var netFwLibs = libGroups.Where(fw => fw.TargetFramework.Framework == ".NETFramework"
      || fw.TargetFramework.Framework == ".NETStandard").OrderByDescending(fw => fw.TargetFramework.Version).FirstOrDefault();

      // Packages with no .NET Framework or .NET Standard lib group yield an empty list.
      if (null != netFwLibs)
      {
        // Get all the dlls in the group.
        var allDlls = netFwLibs.Items.Where(it => it.EndsWith(".dll"));

        // Convert the all the relative DLL path in the nuget package to full path.
        var fullPaths = allDlls.Select(x => Path.Combine(pkgPath, x).ToNormPath());

        // Materialized so callers can enumerate more than once without recomputing the paths.
        return fullPaths.ToList();
      }

      return new List<string>();
    }
  }
}
