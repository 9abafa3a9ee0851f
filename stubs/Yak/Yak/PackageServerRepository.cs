// Stand-in for a package server source: no package server is reachable here, so the source has no
// packages (searches find nothing, lookups and downloads answer null).
using System.Threading.Tasks;

namespace Yak
{
  public class PackageServerRepository : IPackageRepository
  {
    public PackageServerRepository(string source, ProductHeaderValue product) { Source = source; Product = product; }
    public string Source { get; }
    public ProductHeaderValue Product { get; }
    public Task<Package[]> Search(string query) { return Task.FromResult(new Package[0]); }
    public Task<Package> GetPackage(string name) { return Task.FromResult<Package>(null); }
    public Task<PackageVersion> GetVersion(string name, string version) { return Task.FromResult<PackageVersion>(null); }
    public Task<string> Download(string name, string version, string folder) { return Task.FromResult<string>(null); }
  }
}
