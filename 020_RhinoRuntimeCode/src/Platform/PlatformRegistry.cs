/*
 * Keeps registered platforms keyed by their identity and fans calls out to them: output, error
 * inspection, pause and resume, package and file lookup, compile guards, references, converters
 * and reference filters. Query methods build a new registry over a filtered copy of the entries
 * instead of changing this one. Methods that return sequences are iterators, so they read the
 * registry when enumerated, not when called. Where the first answer wins, the order of the
 * underlying dictionary decides which platform answers.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Platform {
  /// <summary>
  /// PlatformRegistry
  /// </summary>
  public sealed class PlatformRegistry : SimpleRegistryVersioned<IPlatform, PlatformIdentity, PlatformSpec, PlatformRegistry> {
    #region Constructors

    public PlatformRegistry() {
    }

    /// <summary>
    /// Private constructor used for applying a query
    /// </summary>
    private PlatformRegistry(IDictionary<PlatformIdentity, IPlatform> registry) : base(registry) {
    }

    #endregion

    #region Register

    /// <inheritdoc/>
    public override void Register(IPlatform platform) {
      // A second platform with an existing id is ignored when it has the same runtime type, with
      // no log and no event; a different type throws.
      if (m_registry.TryGetValue(platform.Id, out var p)) {
        if (platform.GetType() != p.GetType())
          throw new AlreadyRegisteredException($"Platform with id {platform.Id} is already registered");
      } else {
        m_registry[platform.Id] = platform;
        RhinoCode.Logger.Info($"Platform Registered: {platform.Id}");
        OnRegistered(platform);
      }
    }

    #endregion

    #region Query

    /// <inheritdoc/>
    public override PlatformRegistry WherePasses(PlatformSpec query) {
      if (query is null)
        throw new ArgumentNullException(nameof(query));

      // The copy is keyed by id again; ids are already unique here, so ToDictionary meets no
      // duplicates.
      return new PlatformRegistry(m_registry.Values
        .Where(p => query.Matches(p.Id))
        .ToDictionary(s => s.Id));
    }

    /// <inheritdoc/>
    public override PlatformRegistry WherePasses(Func<IPlatform, bool> predicate) {
      if (predicate is null)
        throw new ArgumentNullException(nameof(predicate));

      return new PlatformRegistry(m_registry.Values
        .Where(p => predicate.Invoke(p))
        .ToDictionary(s => s.Id));
    }

    /// <inheritdoc/>
    public override PlatformRegistry OfType<T>() {
      return new PlatformRegistry(m_registry.Values
        .Where(p => p is T)
          .ToDictionary(s => s.Id));
    }

    #endregion

    #region Output

    public void Write(string text) {
      foreach (var platform in m_registry.Values) {
        platform.Write(text);
      }
    }
    public void WriteLine(string text) {
      foreach (var platform in m_registry.Values) {
        platform.WriteLine(text);
      }
    }

    public void WriteError(string text) {
      foreach (var platform in m_registry.Values) {
        platform.WriteError(text);
      }
    }

    public bool InspectError(CodeReference reference, Exception exception) {
      foreach (var platform in m_registry.Values) {
        // Stops at the first platform that handles the error, so later platforms are not asked.
        if (platform.InspectError(reference, exception))
          return true;
      }
      return false;
    }

    public void Pause(PauseContext context) {
      foreach (var platform in m_registry.Values) {
        platform.Pause(context);
      }
    }
    public void Resume() {
      foreach (var platform in m_registry.Values) {
        platform.Resume();
      }
    }


    #endregion

    #region Packages

    public bool TryGetPackage(PackageSpec pkgSpec, out PlatformPackage package) {
      package = null;

      // An empty package id returns false without asking any platform.
      if (string.IsNullOrEmpty(pkgSpec.Id))
        return false;

      foreach (var platform in m_registry.Values) {
        // The first platform that finds the package wins.
        if (platform.TryGetPackage(pkgSpec, out package))
          return true;
      }

      return false;
    }

    public IEnumerable<PlatformPackage> GetPackages() {
      foreach (var platform in m_registry.Values) {
        foreach (var pkg in platform.GetPackages()) {
          yield return pkg;
        }
      }
    }

    /// <summary>
    /// Finds a file the platforms ship (a native library, say) by its name: a platform package
    /// of that file name, else a file of that name beside a platform's assembly or beside this
    /// runtime.
    /// </summary>
    public bool TryGetFilePath(string key, out string path) {
      path = null;
      if (string.IsNullOrEmpty(key))
        return false;

      // Only the file name part of the key is compared against packages, so "sub/lib.so" matches a
      // package located at ".../lib.so".
      var name = System.IO.Path.GetFileName(key);
      var package = GetPackages().FirstOrDefault(p => string.Equals(System.IO.Path.GetFileName(p.Location), name, StringComparison.OrdinalIgnoreCase));
      // A matching package counts only when its file exists on disk.
      if (package is not null && System.IO.File.Exists(package.Location)) {
        path = package.Location;
        return true;
      }

      // Probe order is each platform's assembly folder, then this runtime's assembly folder, then
      // the application base directory; empty or null folders are dropped and repeats are probed
      // once.
      var folders = m_registry.Values.Select(p => System.IO.Path.GetDirectoryName(p.GetType().Assembly.Location))
                              .Append(System.IO.Path.GetDirectoryName(typeof(PlatformRegistry).Assembly.Location))
                              .Append(AppDomain.CurrentDomain.BaseDirectory)
                              .Where(f => !string.IsNullOrEmpty(f))
                              .Distinct();
      foreach (var folder in folders) {
        // The full key is combined here, so a relative subpath is kept; a rooted key is returned
        // unchanged by Path.Combine and checked as is.
        var candidate = System.IO.Path.Combine(folder, key);
        if (System.IO.File.Exists(candidate)) {
          path = candidate;
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Finds an assembly or native library the platforms ship by its file name.
    /// </summary>
    public bool TryGetAssemblyPath(string assemblyName, out string path) {
      // The name is first tried as given, then with ".dll" appended: "Foo" also tries "Foo.dll",
      // while "Foo.DLL" is not retried.
      if (TryGetFilePath(assemblyName, out path))
        return true;

      // A bare name also matches its .dll file.
      return !string.IsNullOrEmpty(assemblyName)
          && !assemblyName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
          && TryGetFilePath(assemblyName + ".dll", out path);
    }
    #endregion

    #region Assembly Settings

    public IEnumerable<CompileGuard> GetCompileGuards(TargetFramework framework, PlatformSpec platformSpec, BuildKind buildKind) {
      // Only platforms passing the spec contribute; the filter is applied when enumeration starts.
      foreach (var platform in WherePasses(platformSpec)) {
        foreach (var define in platform.GetCompileGuards(framework, buildKind)) {
          yield return define;
        }
      }
    }

    /// <summary>
    /// This overload collects guards from every registered platform.
    /// </summary>
    public IEnumerable<CompileGuard> GetCompileGuards(TargetFramework framework, BuildKind buildKind) {
      foreach (var platform in m_registry.Values) {
        foreach (var define in platform.GetCompileGuards(framework, buildKind)) {
          yield return define;
        }
      }
    }

    public IEnumerable<CompileReference> GetReferences(TargetFramework framework) {
      foreach (var platform in m_registry.Values) {
        foreach (var reference in platform.GetReferences(framework)) {
          yield return reference;
        }
      }
    }
    /// <summary>
    /// Like GetCompileGuards, only platforms passing the spec add their references.
    /// </summary>
    public IEnumerable<CompileReference> GetReferences(TargetFramework framework, PlatformSpec platformSpec) {
      foreach (var platform in WherePasses(platformSpec)) {
        foreach (var reference in platform.GetReferences(framework)) {
          yield return reference;
        }
      }
    }

    /// <summary>
    /// Converters are listed platform by platform in registry order.
    /// </summary>
    public IEnumerable<IParamValueConverter> Converters {
      get {
        foreach (var platform in m_registry.Values) {
          foreach (var conv in platform.GetConverters()) {
            yield return conv;
          }
        }
      }
    }
    public IEnumerable<IStorageExtensionFilter> StorageFilters {
      get {
        foreach (var platform in m_registry.Values) {
          foreach (var filter in platform.GetReferenceFilters()) {
            yield return filter;
          }
        }
      }
    }
    #endregion

    #region Utilities

    public bool IsLibraryFile(string path) {
      // PlatformSpec.Any lets every registered platform's filters take part.
      return this.IsLibraryFile(PlatformSpec.Any, path);
    }

    public bool IsLibraryFile(PlatformSpec platformSpec, string path) {
      foreach (var platform in WherePasses(platformSpec)) {
        foreach (var filter in platform.GetReferenceFilters()) {
          foreach (var ext in filter.Extensions) {
            // The extension is prefixed with a dot and compared ignoring case, so extension "dll"
            // matches "lib/A.DLL" but not "adll".
            if (path.EndsWith("." + ext, StringComparison.InvariantCultureIgnoreCase))
              return true;
          }
        }
      }
      return false;
    }

    #endregion
  }

}
