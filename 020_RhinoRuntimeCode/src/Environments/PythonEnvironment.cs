using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// The Python package environments. One environ is shared, the user's site-packages folder
  /// under the runtime directory; packages it lacks are fetched from the package index (a simple
  /// repository, PEP 503) that IndexUrl names.
  /// </summary>
  public class PythonEnvirons : Environs<PythonEnviron, PythonPackageSpec, PythonPackage, PythonEnvironConnection>
  {
    /// <summary>
    /// The environment variable naming the package index (as pip reads it).
    /// </summary>
    public const string INDEX_URL_VARIABLE = "PIP_INDEX_URL";

    public static PythonEnvirons User { get; } = new PythonEnvirons(Path.Combine(RhinoCode.Directory, "python", "site-packages"));

    public PythonEnvirons(string packagesPath)
    {
      Shared = new PythonEnviron(this, "global", packagesPath);
    }

    public override EnvironsIdentity Id { get; } = new EnvironsIdentity("Python", "rhinocode.builtin.pip");

    public override PythonEnviron Shared { get; }

    /// <summary>
    /// The package index asked for packages the environ lacks.
    /// </summary>
    public string IndexUrl { get; set; } = Environment.GetEnvironmentVariable(INDEX_URL_VARIABLE) is string url && url.Length > 0 ? url : "https://pypi.org/simple/";

    /// <summary>
    /// The interpreter the packages are for: besides pure Python wheels, its own compiled wheels
    /// are taken.
    /// </summary>
    public Version PythonVersion { get; set; }

    public override IEnumerable<PythonEnviron> QueryEnvirons()
    {
      yield return Shared;
    }

    public override PythonEnviron OfIdentity(string environId)
      => environId is null || environId == Shared.Id ? Shared : null;

    /// <summary>
    /// Every name resolves to the shared site-packages folder.
    /// </summary>
    public override PythonEnviron CreateEnviron(string environId) => Shared;

    public override bool DeleteEnviron(PythonEnviron environ) => false;

    /// <summary>
    /// A directive names packages as "name==1.2.3, other" (the versions are optional).
    /// </summary>
    public override IEnumerable<PackageSpecDirective> GetDirectives(string directiveText)
      => GetDirectives(directiveText.Split(',').Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => (PackageSpec)new PythonPackageSpec(s.Trim())));

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<IPackageInfo> pkgInfos)
      => GetDirectives(pkgInfos.Select(i => (PackageSpec)new PythonPackageSpec(i.Id, i.Version)));

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<PackageSpec> pkgSpecs)
    {
      var specs = pkgSpecs.ToArray();
      if (specs.Length > 0)
        yield return CreateDirectiveOfFamily(specs, string.Join(", ", specs.Select(s => s.ToPackageSpecString())));
    }

    public override PythonEnvironConnection Connect(ConnectionContext context) => new PythonEnvironConnection(Shared, context);
  }

  /// <summary>
  /// The packages of a site-packages folder, each known by its &lt;name&gt;-&lt;version&gt;.dist-info
  /// folder. A package it lacks is installed from the newest matching wheel on the index.
  /// </summary>
  public class PythonEnviron : FolderEnviron<PythonPackage, PythonEnvironConnection>
  {
    /// <summary>
    /// An unreachable index fails the request within this time.
    /// </summary>
    static readonly HttpClient s_http = new HttpClient { Timeout = TimeSpan.FromSeconds(15) };
    static readonly Regex s_link = new Regex(@"<a\s[^>]*href=""(?<href>[^""]+)""[^>]*>(?<file>[^<]+)</a>", RegexOptions.IgnoreCase);

    readonly PythonEnvirons m_environs;

    public PythonEnviron(PythonEnvirons environs, string id, string location) : base(id, location)
    {
      m_environs = environs;
    }

    #region Query

    public override PythonPackage QueryPackage(PackageSpec pkgSpec)
    {
      var spec = new PythonPackageSpec(pkgSpec);
      return QueryPackages().Where(spec.Matches).OrderByDescending(p => p.Version).FirstOrDefault();
    }

    public override IEnumerable<PythonPackage> QueryPackages() => Installed().Select(i => i.package).ToList();

    IEnumerable<(string folder, PythonPackage package)> Installed()
    {
      foreach (var info in Directory.GetDirectories(Location, "*.dist-info"))
      {
        var parts = Path.GetFileNameWithoutExtension(info).Split('-');
        if (parts.Length == 2 && PackageVersion.TryParse(parts[1], out var version))
          yield return (info, new PythonPackage(parts[0], version));
      }
    }

    string InfoFolder(IPackageInfo package)
      => Installed().First(i => i.package.Id == package.Id && i.package.Version.ToString() == package.Version.ToString()).folder;

    #endregion

    #region Add and remove

    /// <summary>
    /// Deletes the files the package's RECORD lists, and its dist-info folder.
    /// </summary>
    protected override void Delete(PythonPackage package)
    {
      var folder = InfoFolder(package);
      foreach (var file in RecordFiles(folder).Where(File.Exists))
        File.Delete(file);
      Directory.Delete(folder, true);
    }

    /// <summary>
    /// Reads the package's page on the index, unpacks the newest compatible wheel matching the
    /// spec into the folder, then installs its dependencies.
    /// </summary>
    protected override PythonPackage Install(PackageSpec pkgSpec, List<PythonPackage> added)
    {
      var spec = new PythonPackageSpec(pkgSpec);
      var page = new Uri(new Uri(m_environs.IndexUrl.TrimEnd('/') + "/"), spec.Id.ToLowerInvariant() + "/");
      T Fetch<T>(Func<Task<T>> request)
      {
        try
        {
          return request().GetAwaiter().GetResult();
        }
        catch (Exception e) when (e is HttpRequestException || e is TaskCanceledException)
        {
          throw new EnvironException($"Package {spec} could not be fetched from the package index {m_environs.IndexUrl} ({e.GetBaseException().Message})", e);
        }
      }

      var response = Fetch(() => s_http.GetAsync(page));
      if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
        throw new EnvironException($"Package {spec} was not found in the package sources");
      var html = Fetch(() => response.EnsureSuccessStatusCode().Content.ReadAsStringAsync());

      var wheel = s_link.Matches(html).Cast<Match>()
        .Select(m => (href: m.Groups["href"].Value, parts: m.Groups["file"].Value.Trim().Split('-')))
        .Where(w => w.parts.Length >= 5 && w.parts.Last().EndsWith(".whl") && IsCompatible(w.parts))
        .Select(w => (w.href, version: PackageVersion.TryParse(w.parts[1], out var v) ? v : null))
        .Where(w => w.version is not null && spec.Matches(w.version))
        .OrderByDescending(w => w.version)
        .FirstOrDefault();
      if (wheel.href is null)
        throw new EnvironException($"Package {spec} was not found in the package sources");

      using (var stream = Fetch(() => s_http.GetStreamAsync(new Uri(page, wheel.href))))
      using (var archive = new ZipArchive(stream))
        foreach (var entry in archive.Entries.Where(e => e.Name.Length > 0))
        {
          var target = Path.GetFullPath(Path.Combine(Location, entry.FullName));
          Directory.CreateDirectory(Path.GetDirectoryName(target));
          entry.ExtractToFile(target, true);
        }

      var package = QueryPackage(spec) ?? throw new EnvironException($"Package {spec} was not installed from its wheel");
      added.Add(package);
      foreach (var dependency in GetPackageDependencies(spec))
        if (!Contains(dependency))
          Install(dependency, added);
      return package;
    }

    /// <summary>
    /// A wheel (name-version[-build]-python-abi-platform.whl) of pure Python, or compiled for the
    /// interpreter on this machine's Linux.
    /// </summary>
    bool IsCompatible(string[] parts)
    {
      string[] Tags(int fromEnd) => parts[parts.Length - fromEnd].Replace(".whl", "").Split('.');
      var cp = m_environs.PythonVersion is Version v ? $"cp{v.Major}{v.Minor}" : "none";
      var arch = RuntimeInformation.ProcessArchitecture == Architecture.Arm64 ? "aarch64" : "x86_64";
      return Tags(3).Any(t => t == "py3" || t == cp)
        && Tags(2).Any(t => t == "none" || t == cp)
        && Tags(1).Any(t => t == "any" || (cp != "none" && t.Contains("linux") && t.EndsWith(arch)));
    }

    #endregion

    #region Contents

    /// <summary>
    /// The packages its METADATA requires (Requires-Dist), those under a marker left out.
    /// </summary>
    public override IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
    {
      var package = QueryPackage(pkgSpec);
      var metadata = package is null ? null : Path.Combine(InfoFolder(package), "METADATA");
      if (metadata is null || !File.Exists(metadata))
        return Enumerable.Empty<PackageSpec>();

      return File.ReadAllLines(metadata)
        .Where(l => l.StartsWith("Requires-Dist:") && !l.Contains(";"))
        .Select(l => (PackageSpec)new PythonPackageSpec(Regex.Match(l.Substring(14).Trim(), @"^[A-Za-z0-9._-]+").Value))
        .ToList();
    }

    /// <summary>
    /// A pure Python package has no .NET libraries.
    /// </summary>
    public override IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture)
      => Enumerable.Empty<string>();

    /// <summary>
    /// The files the package's RECORD lists.
    /// </summary>
    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
    {
      var package = QueryPackage(pkgSpec);
      return package is null ? Enumerable.Empty<string>() : RecordFiles(InfoFolder(package));
    }

    /// <summary>
    /// The files the RECORD of a dist-info folder lists.
    /// </summary>
    IEnumerable<string> RecordFiles(string infoFolder)
    {
      var record = Path.Combine(infoFolder, "RECORD");
      if (!File.Exists(record))
        return Enumerable.Empty<string>();

      return File.ReadAllLines(record).Where(l => l.Length > 0)
        .Select(l => Path.GetFullPath(Path.Combine(Location, l.Split(',')[0]))).ToList();
    }

    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
    {
      var folder = Path.GetFullPath(Path.Combine(Location, path ?? string.Empty));
      return GetPackageFiles(pkgSpec).Where(f => f.StartsWith(folder)).ToList();
    }

    #endregion

    public override PythonEnvironConnection Connect(ConnectionContext context) => new PythonEnvironConnection(this, context);
  }

  /// <summary>
  /// The installed packages of a Python environ.
  /// </summary>
  public class PythonEnvironConnection : EnvironConnection<PythonEnviron>
  {
    public PythonEnvironConnection(PythonEnviron environ, ConnectionContext context) : base(environ, context)
    {
      RequiresWeb = false;
    }

    public override IEnumerable<IPackageInfo> QueryLocal(CancellationToken token) => m_environ.QueryPackages();

    public override IEnumerable<IPackageInfo> QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token)
      => m_environ.QueryPackages().Where(p => specs.Any(s => s.Matches(p)));

    public override IEnumerable<IPackageInfo> Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token)
      => QueryLocal(specs, token);
  }
}
