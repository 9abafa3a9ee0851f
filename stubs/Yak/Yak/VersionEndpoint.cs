// Stand-in for the package manager client's version queries and downloads (YakClient.Version).
using System;
using System.IO;
using System.Linq;
using System.Threading;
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

    /// <summary>Downloads the package file as Download(name, version) does, reporting 0 and 1 on progress.</summary>
    public async Task<string> Download(string name, string version, bool strict = false, IProgress<float> progress = null, CancellationToken cancellation_token = default)
    {
      cancellation_token.ThrowIfCancellationRequested();
      progress?.Report(0f);
      var file = await Download(name, version);
      progress?.Report(1f);
      return file;
    }

    /// <summary>The versions the sources hold of a package (each source's latest), newest first.</summary>
    public async Task<Version[]> GetAll(string name)
    {
      var versions = new System.Collections.Generic.List<Version>();
      foreach (var repository in m_client.Repositories)
      {
        var package = await repository.GetPackage(name);
        if (package != null && !versions.Any(v => v.Number == package.Version))
          versions.Add(new Version { Name = package.Name, Number = package.Version, Description = package.Description });
      }
      return versions.OrderByDescending(v => Helpers.VersionNumber.TryParse(v.Number, out var n) ? n : null, Comparer.Instance).ToArray();
    }

    /// <summary>The icon of an installed version, read from its folder; null when it has none.</summary>
    public Task<Stream> GetIconAsStream(string name, string version)
    {
      var installed = m_client.List().FirstOrDefault(p => p.Name == name && p.Version == version)?._latest_version;
      if (installed == null || string.IsNullOrWhiteSpace(installed.Icon) || !File.Exists(Path.Combine(installed.InstallPath, installed.Icon)))
        return Task.FromResult<Stream>(null);
      return Task.FromResult<Stream>(File.OpenRead(Path.Combine(installed.InstallPath, installed.Icon)));
    }

    sealed class Comparer : System.Collections.Generic.IComparer<Helpers.VersionNumber>
    {
      public static readonly Comparer Instance = new Comparer();
      public int Compare(Helpers.VersionNumber a, Helpers.VersionNumber b) => a == null ? (b == null ? 0 : -1) : a.CompareTo(b);
    }
  }
}
