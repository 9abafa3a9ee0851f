/*
 * Resolves package specs to single library files without installing anything: a spec is matched to
 * a file on disk, then a platform package, then an assembly already loaded in the current
 * AppDomain. LibraryFileEnviron's add methods only look specs up and return the matches, and its
 * remove methods, dependencies and Contains report nothing. LibraryFile represents one such file,
 * and its static helpers check a path, reject names on a skip list, and load the assembly, falling
 * back to loading by simple name when the runtime reports it already loaded.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  public class LibraryFileEnviron : Environ<LibraryFile, LibraryFileEnvironConnection>
  {
    #region Overrides

    public override event EnvironEventHandler<PackagesEventArgs> PackagesAdded;
    public override event EnvironEventHandler<PackagesEventArgs> PackagesRemoved;

    /// <summary>
    /// Has no setter and is never assigned here, so it keeps the default value of PackageSiteState.
    /// </summary>
    public override PackageSiteState SiteState { get; }

    /// <summary>
    /// Returns false for every spec, even when QueryPackage can resolve it.
    /// </summary>
    public override bool Contains(PackageSpec pkgSpec)
    {
      return false;
    }

    public override IEnumerable<LibraryFile> QueryPackages()
    {
      return RhinoCode.Platforms.GetPackages();
    }

    /// <summary>
    /// The spec's path is tried first, or its Id as a path when it has none; a file that exists but
    /// lacks a library extension is not accepted and the lookup goes on to platform packages, then
    /// loaded assemblies, and ends with null.
    /// </summary>
    public override LibraryFile QueryPackage(PackageSpec pkgSpec)
    {
      string path;
      LibraryFile local;
      if (TryGetLibraryFile(pkgSpec.TryGetPath(out path) ? path : pkgSpec.Id, out local))
        return local;

      PlatformPackage package;
      if (RhinoCode.Platforms.TryGetPackage(pkgSpec, out package))
        return package;

      LibraryFile file;
      if (TryGetGetLoadedAssembly(pkgSpec, out file))
        return file;

      return null;
    }

    /// <summary>
    /// An iterator, so lookups run only when the result is enumerated; specs that resolve to
    /// nothing are left out without error.
    /// </summary>
    public override IEnumerable<LibraryFile> AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      foreach (var pkgSpec in pkgSpecs)
      {
        var package = QueryPackage(pkgSpec);
        if (package != null)
          yield return package;
      }
    }

    /// <summary>
    /// The progress reporter is ignored and nothing is reported.
    /// </summary>
    public override IEnumerable<LibraryFile> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return AddPackages(pkgSpecs);
    }

    public override IEnumerable<LibraryFile> RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return Enumerable.Empty<LibraryFile>();
    }

    public override IEnumerable<LibraryFile> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return Enumerable.Empty<LibraryFile>();
    }

    public override IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
    {
      return Enumerable.Empty<PackageSpec>();
    }

    /// <summary>
    /// Because this is an iterator, QueryPackage runs on the first enumeration, and an unresolved
    /// spec yields an empty sequence.
    /// </summary>
    public override IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture)
    {
      var package = QueryPackage(pkgSpec);
      if (package == null)
        yield break;

      foreach (var file in package.GetLibraries(framework, architecture))
        yield return file;
    }

    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
    {
      var package = QueryPackage(pkgSpec);
      if (package != null)
        yield return package.Location;
    }

    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
    {
      return Enumerable.Empty<string>();
    }

    public override LibraryFileEnvironConnection Connect(ConnectionContext context)
    {
      return new LibraryFileEnvironConnection(this, context);
    }
    #endregion

    /// <summary>
    /// Matches the simple assembly name to the Id with its extension removed, so "Foo.dll" finds
    /// assembly "Foo"; a bare name ("System.Xml.Linq") is matched whole. The first match wins when several are loaded. Dynamic assemblies are skipped
    /// because they have no file.
    /// </summary>
    protected static bool TryGetGetLoadedAssembly(PackageSpec pkgSpec, out LibraryFile file)
    {
      file = null;

      if (string.IsNullOrEmpty(pkgSpec.Id))
        return false;

      var id = pkgSpec.Id.IsLibraryFile() ? Path.GetFileNameWithoutExtension(pkgSpec.Id) : pkgSpec.Id;
      var assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == id);
      if (assembly != null && !assembly.IsDynamic && assembly.Location != null)
      {
        LibraryFile libFile;
        // The loaded assembly's file must still exist and pass the library check, otherwise the
        // match is rejected.
        if (TryGetLibraryFile(assembly.Location, out libFile))
        {
          file = libFile;
          return true;
        }
      }

      return false;
    }

    protected static bool TryGetLibraryFile(string path, out LibraryFile file)
    {
      file = null;
      if (File.Exists(path))
      {
        // The path is made absolute, so relative input is resolved against the process's current
        // directory.
        file = new LibraryFile(new FileInfo(path).FullName);
        return file.IsLibrary;
      }

      return false;
    }

    public override string Id { get; } = "default";
    public override string Location { get; } = string.Empty;
  }

  public class LibraryFile : PackageByPath
  {
    private const string SYSTEM_PRIVATE_CORELIB = "System.Private.CoreLib";

    private const string MSCORELIB = "mscorlib";

    /// <summary>
    /// On the .NET Framework runtime the core library is named mscorlib, so a request for
    /// System.Private.CoreLib is mapped to that name there.
    /// </summary>
    public static AssemblyName TryGetLibraryName(string assmName)
    {
      if (assmName == SYSTEM_PRIVATE_CORELIB && RhinoCode.TargetRuntime == TargetRuntime.NETCLR)
        assmName = MSCORELIB;

      return new AssemblyName(assmName);
    }

    /// <summary>
    /// Validation errors from AssertIsLibrary surface as their own exceptions; a failed load
    /// becomes LoadLibraryException.
    /// </summary>
    public static Assembly LoadLibrary(string path)
    {
      string assmName;
      AssertIsLibrary(path, out assmName);

      Assembly assm;
      if (TrySafeLoadLibrary(path, assmName, out assm))
        return assm;

      throw new LoadLibraryException(path);
    }

    /// <summary>
    /// Catches every exception, including the validation ones from LoadLibrary, and reports them
    /// only as false.
    /// </summary>
    public static bool TryLoadLibrary(string path, out Assembly assembly)
    {
      try
      {
        assembly = LoadLibrary(path);
        return true;
      }
      catch
      {
        assembly = null;
        return false;
      }
    }

    /// <summary>
    /// Set from the path's library check at construction, so a LibraryFile can exist for a path
    /// that is not a library.
    /// </summary>
    public bool IsLibrary { get; protected set; }

    public LibraryFile(string path)
      : base(path)
    {
      IsLibrary = path.IsLibraryFile();
    }

    public LibraryFile(string id, PackageVersion version, string path)
      : base(id, version, path)
    {
      IsLibrary = path.IsLibraryFile();
    }

    public override IEnumerable<string> GetLibraries(TargetFramework framework, TargetArchitecture architecture)
    {
      yield return Location;
    }

    public override IEnumerable<string> GetFiles()
    {
      yield return Location;
    }

    public override IEnumerable<string> GetFiles(string path)
    {
      yield break;
    }

    /// <summary>
    /// An empty path throws ArgumentNullException just as null does. The returned name is the file
    /// name without its extension, which TrySafeLoadLibrary uses for its by-name fallback.
    /// </summary>
    private static void AssertIsLibrary(string path, out string name)
    {
      if (string.IsNullOrEmpty(path))
        throw new ArgumentNullException(nameof(path));

      if (!path.IsLibraryFile())
        throw new InvalidLibraryFileException(path);

      var libName = Path.GetFileNameWithoutExtension(path);
      if (s_skipLibraries.Any(s => s.IsMatch(libName)))
        throw new InvalidLibraryException(path);

      name = libName;
    }

    /// <summary>
    /// Never throws: a load error whose message contains "is already loaded" retries Assembly.Load
    /// by simple name, and any other error, or a failing retry, is logged and gives false.
    /// </summary>
    static bool TrySafeLoadLibrary(string fullPath, string name, out Assembly assembly)
    {
      assembly = null;
      try
      {
        RhinoCode.Logger.Debug($"Loading dotnet library @ {fullPath}");
        assembly = Assembly.LoadFrom(fullPath);
        return true;
      }
      catch (Exception e)
      {
        try
        {
          if (e.Message.Contains("is already loaded"))
          {
            assembly = Assembly.Load(name);
            return true;
          }

          RhinoCode.Logger.Error(string.Format("Failed to load library from {0} | {1}", fullPath, e));
        }
        catch (Exception inner)
        {
          RhinoCode.Logger.Error(string.Format("Failed to load library {0} | {1}", name, inner));
        }
      }
      
      return false;
    }

    /// <summary>
    /// The pattern is not anchored, so any file name containing System.Private.CoreLib is rejected,
    /// not only an exact match.
    /// </summary>
    private static readonly Regex[] s_skipLibraries =
    {
      new Regex(@"System\.Private\.CoreLib"),
    };

    /// <summary>
    /// A single storage filter that accepts files with the dll extension.
    /// </summary>
    public static IStorageFilter[] LibraryFileStorageFilters { get; } =
    {
      new StorageExtensionFilter("Library File (*.dll)", "dll")
    };
  }
}
