// Stand-in for the package manager client: queries its package sources and installs package files
// (zip archives with a manifest.yml) into the package folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;

namespace Yak
{
  public class YakClient
  {
    public YakClient(params IPackageRepository[] repositories)
    {
      Repositories = repositories ?? new IPackageRepository[0];
      Package = new PackageEndpoint(this);
      Version = new VersionEndpoint(this);
    }

    /// <summary>A client on the sources (one address or folder, or several separated by ';' or ',').</summary>
    public YakClient(ProductHeaderValue product, string source)
      : this((source ?? string.Empty).Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries).Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => PackageRepositoryFactory.Create(s, product)).ToArray()) { }

    /// <summary>The address of the public package server's API; a setting, pointed at this machine here.</summary>
    public static string YakApiUrl { get; set; } = "http://localhost/yak/api/v1";

    public IPackageRepository[] Repositories { get; }
    /// <summary>The folder packages are installed into, one sub-folder per package and version.</summary>
    public string PackageFolder { get; set; }
    public PackageEndpoint Package { get; }
    public VersionEndpoint Version { get; }

    public event EventHandler<PackageInstalledEventArgs> PackageInstalled;

    /// <summary>The packages of all sources matching the query, each name once.</summary>
    public async Task<Package[]> Search(string query)
    {
      var found = new List<Package>();
      foreach (var repository in Repositories)
        foreach (var package in await repository.Search(query))
          if (!found.Any(p => string.Equals(p.Name, package.Name, StringComparison.OrdinalIgnoreCase))) found.Add(package);
      return found.ToArray();
    }

    /// <summary>The packages installed in PackageFolder (name\version folders holding a manifest.yml), each with its newest version.</summary>
    public Package[] List()
    {
      var list = new List<Package>();
      if (string.IsNullOrEmpty(PackageFolder) || !Directory.Exists(PackageFolder)) return list.ToArray();
      foreach (var packageFolder in Directory.GetDirectories(PackageFolder))
      {
        Helpers.VersionNumber newest = null;
        foreach (var versionFolder in Directory.GetDirectories(packageFolder))
          if (File.Exists(Path.Combine(versionFolder, "manifest.yml")) && Helpers.VersionNumber.TryParse(Path.GetFileName(versionFolder), out var number) && (newest == null || number.CompareTo(newest) > 0))
            newest = number;
        if (newest != null)
        {
          var package = new Package { Name = Path.GetFileName(packageFolder), Version = Directory.GetDirectories(packageFolder).Select(Path.GetFileName).First(v => Helpers.VersionNumber.TryParse(v, out var n) && n.CompareTo(newest) == 0) };
          package._latest_version = ReadManifest(Path.Combine(packageFolder, package.Version));
          package.Description = package._latest_version.Description;
          list.Add(package);
        }
      }
      return list.ToArray();
    }

    /// <summary>The version installed in a folder, as its manifest.yml describes it (simple "key: value" lines).</summary>
    static Version ReadManifest(string folder)
    {
      var version = new Version { InstallPath = folder, CreatedAt = Directory.GetCreationTime(folder) };
      foreach (var line in File.ReadAllLines(Path.Combine(folder, "manifest.yml")))
      {
        int colon = line.IndexOf(':');
        if (colon < 0 || line.StartsWith(" ")) continue;
        var value = line.Substring(colon + 1).Trim().Trim('"', '\'');
        switch (line.Substring(0, colon))
        {
          case "name": version.Name = value; break;
          case "version": version.Number = value; break;
          case "description": version.Description = value; break;
          case "url": version.HomepageUrl = value; break;
          case "icon": version.Icon = value; break;
          case "authors": version.Authors = value; break;
        }
      }
      return version;
    }

    /// <summary>Deletes the installed package's folder; UninstallException when some files could not be deleted.</summary>
    public void Remove(string name)
    {
      var folder = Path.Combine(PackageFolder ?? string.Empty, name);
      if (string.IsNullOrEmpty(PackageFolder) || !Directory.Exists(folder)) throw new YakException($"Package '{name}' is not installed");
      try { Directory.Delete(folder, true); }
      catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException) { throw new UninstallException($"Some files of '{name}' could not be removed: {ex.Message}"); }
    }

    /// <summary>
    /// Downloads the version of the package (its latest when version is null) from the first source that
    /// has it and installs it, reporting the steps; an ApiException with status 404 when no source has it.
    /// </summary>
    public async Task Install(string name, string version, IProgress<string> progress)
    {
      if (version == null)
        foreach (var repository in Repositories)
        {
          var package = await repository.GetPackage(name);
          if (package != null) { version = package.Version; break; }
        }
      string file = null;
      if (version != null)
      {
        var folder = Path.Combine(Path.GetTempPath(), "yak", Path.GetRandomFileName());
        Directory.CreateDirectory(folder);
        foreach (var repository in Repositories)
          if ((file = await repository.Download(name, version, folder)) != null) break;
      }
      if (file == null) throw new ApiException(404, $"Package '{name}' ({version ?? "latest"}) was not found in any of the package sources");
      progress?.Report($"Installing {name} ({version})...");
      Install(file);
      progress?.Report($"Installed {name} ({version})");
    }

    /// <summary>Installs the version of the package (its latest when null).</summary>
    public Task Install(string name, Version version, IProgress<string> progress) { return Install(name, version?.Number, progress); }

    /// <summary>Unpacks a package file into PackageFolder\name\version and raises PackageInstalled.</summary>
    public void Install(string file)
    {
      if (string.IsNullOrEmpty(PackageFolder)) throw new YakException("No package folder is set");
      string name = null, version = null;
      using (var archive = ZipFile.OpenRead(file))
      {
        var manifest = archive.GetEntry("manifest.yml") ?? throw new YakException($"'{Path.GetFileName(file)}' holds no manifest.yml");
        using (var reader = new StreamReader(manifest.Open()))
        {
          string line;
          while ((line = reader.ReadLine()) != null)
          {
            if (line.StartsWith("name:")) name = line.Substring(5).Trim().Trim('"', '\'');
            else if (line.StartsWith("version:")) version = line.Substring(8).Trim().Trim('"', '\'');
          }
        }
        if (string.IsNullOrEmpty(name) || string.IsNullOrEmpty(version))
          throw new YakException($"The manifest of '{Path.GetFileName(file)}' names no package name or version");

        var packageFolder = Path.Combine(PackageFolder, name);
        var isUpdate = Directory.Exists(packageFolder) && Directory.EnumerateDirectories(packageFolder).Any();
        var target = Path.Combine(packageFolder, version);
        if (Directory.Exists(target)) Directory.Delete(target, true);
        Directory.CreateDirectory(target);
        archive.ExtractToDirectory(target);
        PackageInstalled?.Invoke(this, new PackageInstalledEventArgs(name, version, target, isUpdate));
      }
    }
  }
}
