// Stand-in for the package manager client's package queries (YakClient.Package).
using System.Threading.Tasks;

namespace Yak
{
  public class PackageEndpoint
  {
    readonly YakClient m_client;
    internal PackageEndpoint(YakClient client) { m_client = client; }

    /// <summary>The package with its latest version from the first source that has it.</summary>
    public async Task<Package> Get(string name)
    {
      foreach (var repository in m_client.Repositories)
      {
        var package = await repository.GetPackage(name);
        if (package != null) return package;
      }
      throw new YakException($"Package '{name}' was not found in any of the package sources");
    }

    /// <summary>All packages of all sources.</summary>
    public Task<Package[]> GetAll() => m_client.Search(string.Empty);
  }
}
