// Stand-in for the package manager client's version queries and downloads (YakClient.Version).
using System.IO;
using System.Threading.Tasks;

namespace Yak
{
  public class VersionEndpoint
  {
    readonly YakClient m_client;
    internal VersionEndpoint(YakClient client) { m_client = client; }

    public async Task<PackageVersion> Get(string name, string version)
    {
      foreach (var repository in m_client.Repositories)
      {
        var found = await repository.GetVersion(name, version);
        if (found != null) return found;
      }
      throw new YakException($"Version {version} of package '{name}' was not found in any of the package sources");
    }

    /// <summary>Downloads the package file into a temporary folder and answers its path.</summary>
    public async Task<string> Download(string name, string version)
    {
      var folder = Path.Combine(Path.GetTempPath(), "yak", Path.GetRandomFileName());
      Directory.CreateDirectory(folder);
      foreach (var repository in m_client.Repositories)
      {
        var file = await repository.Download(name, version, folder);
        if (file != null) return file;
      }
      throw new YakException($"Version {version} of package '{name}' was not found in any of the package sources");
    }
  }
}
