using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// Defines an abstract base class that provides mutable access to
  /// remote, i.e. site, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteLibraryMutable<TCode>
      : SiteLibraryMutable<ILibraryPath, TCode>,
      IStorageSiteLibraryMutable<TCode>
      where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteLibraryMutable()
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }

    /// <inheritdoc />
    protected override ILibraryPath CreatePath(Uri uri)
    {
      // Pass
      return new LibraryPath(uri);
    }

    /// <inheritdoc />
    protected override ILibraryShelf<ILibraryPath, TCode> CreateShelf(ILibraryPath path, IEnumerable<ILibraryPath> paths, IEnumerable<TCode> codes)
    {
      // Pass
      return new LibraryShelf<TCode>(path, paths, codes);
    }
  }

  /// <summary>
  /// Defines an abstract base class that provides mutable access to
  /// remote, i.e. site, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TPath">The library's respective path type.</typeparam>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteLibraryMutable<TPath, TCode>
      : SiteLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode>,
        IStorageSiteLibraryMutable<TPath, TCode>
      where TPath : class, ILibraryPath where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteLibraryMutable()
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }
  }
}
