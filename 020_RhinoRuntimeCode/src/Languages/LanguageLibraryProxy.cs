using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Deployment;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Base class for all proxies to <see cref="ILanguageLibrary"/> implementation.
  /// </summary>
  public abstract class LanguageLibraryProxy<TCode, TLibrary> : LanguageLibraryProxy<LibraryPath, TCode, TLibrary>
    where TCode : class, ICode
    where TLibrary : ILanguageLibrary
  {
    #region constructors

    /// <summary>
    /// Public empty constructor, for deserialization only.
    /// </summary>
    [DataConstructor]
    protected LanguageLibraryProxy() { }

    /// <summary>
    /// Initialize proxy with absolute base location.
    /// </summary>
    /// <param name="baseUri">Absolute location to use when resolving relative references.</param>
    /// <param name="spec">Language spec to go with the library.</param>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(Uri baseUri, LanguageSpec spec, TLibrary library) : base(baseUri, spec, library) { }

    /// <summary>
    /// Initialize proxy for a library.
    /// </summary>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(TLibrary library) : base(library) { }
    #endregion
  }

  /// <summary>
  /// Base class for all proxies to <see cref="ILanguageLibrary"/> implementation.
  /// </summary>
  public abstract class LanguageLibraryProxy<TPath, TCode, TLibrary> : LanguageLibraryProxy<LibraryShelf<TPath, TCode>, TPath, TCode, TLibrary>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
    where TLibrary : ILanguageLibrary
  {
    #region constructors

    /// <summary>
    /// Public empty constructor, for deserialization only.
    /// </summary>
    [DataConstructor]
    protected LanguageLibraryProxy() { }

    /// <summary>
    /// Initialize proxy with absolute base location.
    /// </summary>
    /// <param name="baseUri">Absolute location to use when resolving relative references.</param>
    /// <param name="spec">Language spec to go with the library.</param>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(Uri baseUri, LanguageSpec spec, TLibrary library) : base(baseUri, spec, library) { }

    /// <summary>
    /// Initialize proxy for a library.
    /// </summary>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(TLibrary library) : base(library) { }
    #endregion
  }

  /// <summary>
  /// Base class for all proxies to <see cref="ILanguageLibrary"/> implementation.
  /// </summary>
  public abstract class LanguageLibraryProxy<TShelf, TPath, TCode, TLibrary> : LibraryProxy<TShelf, TPath, TCode, TLibrary>
    where TShelf : ILibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
    where TLibrary : ILanguageLibrary
  {
    #region protected fields
    /// <summary>
    /// Starts as an empty string rather than null, so an instance made through the data constructor
    /// still returns a non-null Name until saved data fills it in.
    /// </summary>
    protected string m_name = string.Empty;
    /// <summary>
    /// Defaults to Any so that a proxy restored without a stored spec is not tied to one language.
    /// </summary>
    protected LanguageSpec m_spec = LanguageSpec.Any;
    #endregion

    #region constructors

    /// <summary>
    /// Public empty constructor, for deserialization only.
    /// </summary>
    [DataConstructor]
    protected LanguageLibraryProxy() { }

    /// <summary>
    /// Initialize proxy with absolute base location.
    /// </summary>
    /// <param name="baseUri">Absolute location to use when resolving relative references.</param>
    /// <param name="spec">Language spec to go with the library.</param>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(Uri baseUri, LanguageSpec spec, TLibrary library) : base(baseUri, library)
    {
      // The name is copied once at construction. A later rename of the library does not reach this
      // proxy. The library must not be null, because its Name is read here.
      m_name = library.Name;
      // Takes the spec passed by the caller, not library.LanguageSpec. This overload can therefore
      // pair a library with a spec other than the one it reports, for example when resolving
      // relative references against baseUri for a specific language.
      m_spec = spec;
    }

    /// <summary>
    /// Initialize proxy for a library.
    /// </summary>
    /// <param name="library">Library instance to proxy for.</param>
    protected LanguageLibraryProxy(TLibrary library) : base(library)
    {
      // Copied once, like the other constructor. The proxy keeps this name even if the library
      // changes afterwards.
      m_name = library.Name;
      // With no explicit spec given, the proxy takes the library's own LanguageSpec. The value is
      // captured at construction, so later changes on the library are not reflected in
      // LanguageSpec here.
      m_spec = library.LanguageSpec;
    }
    #endregion

    #region ILanguageLibrary members

    /// <inheritdoc/>
    public string Name => m_name;

    /// <inheritdoc/>
    public LanguageSpec LanguageSpec => m_spec;
    #endregion

    #region methods

    /// <inheritdoc/>
    public abstract IEnumerable<IPackage> RestorePackages(BuildOptions options);

    /// <inheritdoc/>
    public abstract IEnumerable<IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress);

    /// <inheritdoc/>
    public abstract IEnumerable<IPackage> RestorePackages(IPathResolver resolver);


    /// <inheritdoc/>
    public abstract IEnumerable<IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress);

    /// <inheritdoc/>
    public abstract bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis);

    /// <inheritdoc/>
    public abstract CompileReference Build(LibraryBuildContext context);

    #endregion
  }
}
