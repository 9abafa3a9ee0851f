/*
 * Base class for libraries of source code in one language family. It filters its code entries by
 * LanguageSpec and turns them into package requirements through a package specifier. It then
 * queries or restores those packages, keeping one cached set that later calls share. QueryPackages
 * fills the cache without restoring, and RestorePackages restores it and marks it as restored.
 * OnLibraryChanged drops the cache, so the next call rebuilds it from the current codes. Building
 * is left to subclasses. Write and TryReadLibrary save and load the name and language spec in the
 * same order, ahead of the base library data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using Rhino.Runtime.Code.Exceptions;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Directories;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  using Storage;

  public abstract class LanguageSourceLibrary : Library<ILibraryPath, LibrarySourceEntry>, ILanguageLibrary
  {
    /// <summary>
    /// Placeholder library with no build support: Build throws NotSupportedException, and TryBuild
    /// returns false with a null reference and an empty diagnosis.
    /// </summary>
    protected class EmptySourceLibrary : LanguageSourceLibrary
    {
      /// <summary>
      /// It is created through the private parameterless constructor, so it skips the
      /// LanguageSpec.Any check and keeps Any as its spec.
      /// </summary>
      public EmptySourceLibrary() { Name = "empty"; }

      public override CompileReference Build(LibraryBuildContext context)
      {
        throw new NotSupportedException();
      }

      public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
      {
        reference = null; diagnosis = Diagnosis.Empty; return false;
      }
    }

    /// <summary>
    /// One shared instance, created once when the type is initialized.
    /// </summary>
    public static LanguageSourceLibrary Empty { get; } = new EmptySourceLibrary();
    public string Name { get; protected set; } = string.Empty;
    public LanguageSpec LanguageSpec { get; protected set; } = LanguageSpec.Any;

    /// <summary>
    /// Cached package set shared by QueryPackages and RestorePackages; null means nothing is
    /// cached.
    /// </summary>
    protected CompilePackageSet m_restoredEntrySet = null;
    /// <summary>
    /// Tells a restored cache apart from one that was only queried.
    /// </summary>
    private bool m_entrySetRestored = false;
    /// <summary>
    /// Default specifier, used unless a constructor that takes a specifier replaces it.
    /// </summary>
    protected ICodePackageSpecifier m_packageSpecifier = new PackageSpecifierByText();

    private LanguageSourceLibrary() { }

    /// <summary>
    /// The base URI is RhinoCode.Base, then the taxon URI, then "libs/" and the name, so a library
    /// named mylib ends in libs/mylib.
    /// </summary>
    protected LanguageSourceLibrary(LanguageSpec spec, string name)
      : base(new Uri(string.Format("{0}{1}libs/{2}",
        RhinoCode.Base, spec.Taxon.ToUri(), name)))
    {
      if (spec == LanguageSpec.Any)
        throw new LibraryException("Language spec of a LanguageSourceLibrary must at least specify language family");

      Name = name;
      LanguageSpec = spec;
    }
    protected LanguageSourceLibrary(LanguageSpec spec, string name, ICodePackageSpecifier packageSpecifier)
      : this(spec, name)
    {
      if (packageSpecifier == null) throw new ArgumentNullException("packageSpecifier");
      m_packageSpecifier = packageSpecifier;
    }
    /// <summary>
    /// Copies the codes of another library whose spec matches the filter. Codes that have a URI are
    /// moved under this library's Base while keeping their relative path, so library.Base plus
    /// sub/a.py becomes Base plus sub/a.py.
    /// </summary>
    protected LanguageSourceLibrary(LanguageSpec spec, LanguageSpec filterlanguageSpec, ILanguageLibrary library)
      : base(new Uri(string.Format("{0}{1}libs/{2}",
        RhinoCode.Base, spec.Taxon.ToUri(), library.Name)))
    {
      if (spec == LanguageSpec.Any)
        throw new LibraryException("Language spec of a LanguageSourceLibrary must at least specify language family");

      Name = library.Name;
      LanguageSpec = spec;

      foreach (var code in library.GetCodes())
      {
        if (filterlanguageSpec.Matches(code.LanguageSpec))
        {
          var uri = code.Uri;
          if (code.HasUri())
          {
            var uriOffset = library.Base.GetRelativeUri(code.Uri);
            uri = new Uri(Base, uriOffset);
          }

          m_codes.Add(new LibrarySourceEntry(code, LanguageSpec, uri));
        }
      }
    }
    protected LanguageSourceLibrary(LanguageSpec spec, LanguageSpec filterlanguageSpec, ILanguageLibrary library, ICodePackageSpecifier packageSpecifier)
      : this(spec, filterlanguageSpec, library)
    {
      if (packageSpecifier == null) throw new ArgumentNullException("packageSpecifier");
      m_packageSpecifier = packageSpecifier;
    }

    public virtual void Add(ICode code)
    {
      LockAndAdd(new LibrarySourceEntry(code, LanguageSpec));
    }

    public virtual IEnumerable<IPackage> RestorePackages(BuildOptions options)
    {
      var resolver = CreatePathResolverWithBase(options);
      return RestorePackages(resolver);
    }
    public virtual IEnumerable<IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress)
    {
      var resolver = CreatePathResolverWithBase(options);
      return RestorePackages(resolver, progress);
    }
    public virtual IEnumerable<IPackage> RestorePackages(IPathResolver resolver)
    {
      if (resolver == null) throw new ArgumentNullException("resolver");
      // Restores when nothing is cached or when the cached set came from QueryPackages without
      // being restored.
      if (m_restoredEntrySet == null || !m_entrySetRestored)
      {
        var entrySet = QueryPackageSpecEntries();
        return RestorePackages(entrySet, resolver);
      }

      // Once a set is restored, the resolver and progress passed in are not used. A set that came
      // from QueryPackages, which does not restore, is restored here first.
      return (IEnumerable<IPackage>)m_restoredEntrySet ?? Enumerable.Empty<IPackage>();
    }
    public virtual IEnumerable<IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress)
    {
      if (resolver == null) throw new ArgumentNullException("resolver");
      if (m_restoredEntrySet == null || !m_entrySetRestored)
      {
        var entrySet = QueryPackageSpecEntries();
        return RestorePackages(entrySet, resolver, progress);
      }

      return (IEnumerable<IPackage>)m_restoredEntrySet ?? Enumerable.Empty<IPackage>();
    }
    protected IEnumerable<IPackage> RestorePackages(PackageSpecEntrySet entrySet, IPathResolver resolver, IProgress<ProgressReport> progress = null)
    {
      var enableProgress = progress != null;
      // The result is a new HashSet filled from the restored set, so duplicates are dropped and
      // callers do not receive the cache object itself.
      var packages = new HashSet<IPackage>();

      if (enableProgress) m_restoredEntrySet = entrySet.RestorePackages(resolver, progress);
      else m_restoredEntrySet = entrySet.RestorePackages(resolver);
      // The cache and flag change only after RestorePackages returns; if it throws, the previous
      // cache stays as it was.
      m_entrySetRestored = true;

      packages.UnionWith(m_restoredEntrySet);
      return packages;
    }

    protected CompilePackageSet QueryPackages(LibraryBuildOptions options)
    {
      // Only null is checked, so a cached set is returned whether or not it was restored, until
      // OnLibraryChanged clears it.
      if (m_restoredEntrySet == null)
      {
        var resolver = CreatePathResolverWithBase(options);
        var entrySet = QueryPackageSpecEntries();
        m_restoredEntrySet = entrySet.QueryPackages(resolver);
        m_entrySetRestored = false;
      }
      // The same cache serves RestorePackages, which restores again when the cached set was only
      // queried.
      return m_restoredEntrySet;
    }
    protected PackageSpecEntrySet QueryPackageSpecEntries()
    {
      // Entries that several codes share are kept once, as far as PackageSpecEntry equality
      // allows.
      var entries = new HashSet<PackageSpecEntry>();
      foreach (var code in GetCodes())
      {
        var specifier = m_packageSpecifier.Specify(code);
        foreach (var entry in specifier.Entries)
        {
          entries.Add(entry);
        }
      }

      return new PackageSpecEntrySet(entries);
    }
    protected IPathResolver CreatePathResolverWithBase(BuildOptions options)
    {
      // Searches the directory that holds the library's base path first, with options.PathResolver
      // chained behind it through Else.
      if (options.PreferBasePathResolution)
        return new SearchPathResolver(Path.GetDirectoryName(Base.ToNormPath())).Else(options.PathResolver);
      return options.PathResolver;
    }

    /// <summary>
    /// Adds Name to the base signature before hashing, so libraries that differ only by name get
    /// different signatures.
    /// </summary>
    public override string Signature
    {
      get
      {
        var builder = new StringBuilder();
        builder.Append(base.Signature);
        builder.Append(Name);
        return StorageCharData.ComputeSignature(builder.ToString());
      }
    }

    protected override IEnumerable<LibrarySourceEntry> SafeGetCodes()
    {
      // Codes whose spec does not match this library's LanguageSpec are hidden from GetCodes and
      // from package queries.
      return m_codes.Where(c => LanguageSpec.Matches(c.LanguageSpec));
    }
    protected override void OnLibraryChanged()
    {
      base.OnLibraryChanged();
      // Only the set is cleared. A null cache already makes RestorePackages and QueryPackages
      // rebuild, whatever the flag says.
      m_restoredEntrySet = null;
    }

    protected override ILibraryPath CreatePath(Uri uri)
    {
      return new LibraryPath(uri);
    }
    protected override ILibraryShelf<ILibraryPath, LibrarySourceEntry> CreateShelf(ILibraryPath path, IEnumerable<ILibraryPath> paths, IEnumerable<LibrarySourceEntry> codes)
    {
      return new LibraryShelf<ILibraryPath, LibrarySourceEntry>(path, paths, codes);
    }

    public abstract bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis);
    public abstract CompileReference Build(LibraryBuildContext context);

    /// <summary>
    /// Reads the name and then the language, the order Write uses. The rest of the data is read by
    /// the library that the resolved language creates.
    /// </summary>
    public static bool TryReadLibrary(IReader reader, out ILanguageLibrary library)
    {
      var name = reader.ReadString("name");
      var spec = reader.Read<LanguageSpec>("language");
      if (RhinoCode.Languages.TryResolveLanguage(spec, out var language, null))
      {
        var languageLibrary = language.CreateLibrary(name);
        languageLibrary.Read(reader);
        library = languageLibrary;
        return true;
      }

      // When the language cannot be resolved, library is null and nothing past the name and
      // language is read.
      library = null;
      return false;
    }

    public override void Write(IWriter writer)
    {
      // Name and language must come before the base data, because TryReadLibrary needs them to
      // create the library that reads the rest.
      writer.WriteString("name", Name);
      writer.Write<LanguageSpec>("language", LanguageSpec);
      base.Write(writer);
    }
  }
}
