// Stand-in for a package source of the package manager client.
using System.Threading.Tasks;

namespace Yak
{
  public interface IPackageRepository
  {
    /// <summary>The source as configured (a server address or a folder).</summary>
    string Source { get; }
    Task<Package[]> Search(string query);
    /// <summary>The package with its latest version, or null when the source does not have it.</summary>
    Task<Package> GetPackage(string name);
    /// <summary>The given version of a package, or null when the source does not have it.</summary>
    Task<PackageVersion> GetVersion(string name, string version);
    /// <summary>Downloads a version into the folder and answers the file; null when the source does not have it.</summary>
    Task<string> Download(string name, string version, string folder);
  }
}
