using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Runtime;
using Yak;
using Yak.Helpers;

namespace Commands.Commands
{
  /// <summary>
  /// The package manager's work outside its dialog: the client on the configured package sources,
  /// packages installed from a file (dropped or opened), the update check after start and the
  /// clean-up of superseded package versions.
  /// </summary>
  static partial class PackageManager
  {
    /// <summary>The package manager's settings (Options\PackageManager); null before anything was stored there.</summary>
    static PersistentSettings Settings
      => PersistentSettings.RhinoAppSettings.TryGetChild("Options", out var options) && options.TryGetChild("PackageManager", out var settings) ? settings : null;

    /// <summary>Whether only distributions built for this host version count as compatible.</summary>
    public static bool StrictVersion => Settings?.GetBool("StrictVersion", false) ?? false;

    /// <summary>A client on the configured sources (separated by ';' or ','), installing into the current user's package folder.</summary>
    public static YakClient CreateYakClient(string productName)
    {
      var product = new ProductHeaderValue(productName, RhinoApp.Version.ToString());
      var sources = (PackageManagerSettings.Sources ?? string.Empty).Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries);
      var repositories = sources.Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => PackageRepositoryFactory.Create(s, product)).ToArray();
      return new YakClient(repositories) { PackageFolder = HostUtils.AutoInstallPlugInFolder(true) };
    }

    /// <summary>
    /// Installs a package file (name-version-distribution.yak). False when the file is no package
    /// file or cannot be installed; yakPackageName and yakPackageSuffix are read from the file name.
    /// </summary>
    public static bool InstallPackageFromFile(string path, out string packageName, out bool installed, out string yakPackageName, out string yakPackageSuffix)
    {
      packageName = yakPackageName = yakPackageSuffix = null;
      installed = false;
      if (string.IsNullOrEmpty(path) || !string.Equals(Path.GetExtension(path), ".yak", StringComparison.OrdinalIgnoreCase) || !File.Exists(path))
        return false;

      // name-version-distribution: the version is the first part that parses as one.
      var parts = Path.GetFileNameWithoutExtension(path).Split('-');
      var versionIndex = Array.FindIndex(parts, 1, p => VersionNumber.TryParse(p, out _));
      yakPackageName = versionIndex > 0 ? string.Join("-", parts.Take(versionIndex)) : parts[0];
      yakPackageSuffix = versionIndex > 0 && versionIndex + 1 < parts.Length ? string.Join("-", parts.Skip(versionIndex + 1)) : string.Empty;

      var client = CreateYakClient("rhino");
      string name = null;
      client.PackageInstalled += (sender, e) => name = e.Name;
      try
      {
        client.Install(path);
      }
      catch (Exception ex) when (ex is YakException || ex is InvalidDataException || ex is IOException)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Unable to install the package \"{0}\": {1}", 1495), Path.GetFileName(path), ex.Message);
        return false;
      }
      packageName = name;
      installed = name != null;
      return installed;
    }

    /// <summary>
    /// After the delay, looks up each installed package on the sources and reports the ones with a
    /// newer version; off when the package manager's CheckForUpdates setting is off.
    /// </summary>
    public static Task UpdatePackagesAsync(int delayMilliseconds = 10000)
    {
      if (!(Settings?.GetBool("CheckForUpdates", true) ?? true))
        return Task.CompletedTask;
      return Task.Run(async () =>
      {
        if (delayMilliseconds > 0)
          await Task.Delay(delayMilliseconds);
        var client = CreateYakClient("rhino");
        foreach (var installed in client.List())
        {
          Package latest;
          try
          {
            latest = await client.Package.Get(installed.Name);
          }
          catch (YakException)
          {
            continue; // not on any source
          }
          if (VersionNumber.TryParse(installed.Version, out var have) && VersionNumber.TryParse(latest?.Version, out var newest) && newest.CompareTo(have) > 0)
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Package update available: {0} {1} (installed {2})", 1496), installed.Name, latest.Version, installed.Version);
        }
      });
    }

    /// <summary>Deletes the superseded versions of each installed package, keeping the newest.</summary>
    public static void CleanUpPackages()
    {
      var folder = HostUtils.AutoInstallPlugInFolder(true);
      if (!Directory.Exists(folder))
        return;
      foreach (var installed in CreateYakClient("rhino").List())
      {
        if (!VersionNumber.TryParse(installed.Version, out var keep))
          continue;
        foreach (var version in Directory.GetDirectories(Path.Combine(folder, installed.Name)))
        {
          if (VersionNumber.TryParse(Path.GetFileName(version), out var number) && number.CompareTo(keep) < 0)
          {
            try { Directory.Delete(version, true); }
            catch (IOException) { } // in use: removed at a later start
            catch (UnauthorizedAccessException) { }
          }
        }
      }
    }
  }
}
