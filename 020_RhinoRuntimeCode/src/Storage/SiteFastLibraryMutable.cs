using System;
using System.Collections.Generic;
using System.IO;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// Defines an abstract base class that provides optimized mutable access to
  /// remote, i.e. site, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibraryMutable<TCode>
      : SiteFastLibraryMutable<ILibraryPath, TCode> where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibraryMutable()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }

  }

  /// <summary>
  /// Defines an abstract base class that provides optimized mutable access to
  /// remote, i.e. site, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TPath">The library's respective path type.</typeparam>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibraryMutable<TPath, TCode>
      : SiteFastLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode>
      where TPath : class, ILibraryPath where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibraryMutable()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }

  }

  /// <summary>
  /// Defines an abstract base class that provides optimized mutable access to
  /// remote, i.e. site, storage.
  /// </summary>
  /// <typeparam name="TShelf">The library's respective shelf type.</typeparam>
  /// <typeparam name="TPath">The library's respective path type.</typeparam>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibraryMutable<TShelf, TPath, TCode>
      : SiteFastLibrary<TShelf, TPath, TCode>,
        IStorageSiteFastLibraryMutable
      where TShelf : ILibraryShelf<TPath, TCode>
      where TPath : class, ILibraryPath
      where TCode : Template
  {
    /// <inheritdoc />
    protected bool m_readOnly;

    /// <inheritdoc cref="IStorageSiteOps.GetAttributes(Uri)" />
    public abstract FileAttributes GetAttributes(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.Exists(Uri)" />
    public abstract bool Exists(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.Load(Uri)" />
    public abstract IStorage Load(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.Make(Uri)" />
    public abstract bool Make(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.Move(Uri, Uri)" />
    public abstract bool Move(Uri fromUri, Uri toUri);

    /// <inheritdoc cref="IStorageSiteOps.Remove(Uri)" />
    public abstract bool Remove(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.TryLoad(Uri, out IStorage)" />
    public abstract bool TryLoad(Uri uri, out IStorage storage);

    /// <inheritdoc cref="IStorageSiteOps.TryMake(Uri)" />
    public abstract bool TryMake(Uri uri);

    /// <inheritdoc cref="IStorageSiteOps.TryMove(Uri, Uri)" />
    public abstract bool TryMove(Uri fromUri, Uri toUri);

    /// <inheritdoc cref="IStorageSiteOps.TryRemove(Uri)" />
    public abstract bool TryRemove(Uri uri);

    /// <summary>
    /// Gets or sets a value indicating whether this library is read-only.
    /// </summary>
    public bool IsReadOnly
    {
      // The getter reads the field directly, so it never raises OnReadOnlyChanged; derived classes
      // that set m_readOnly themselves bypass the notification as well.
      get => m_readOnly;

      // The setter is protected so only the library decides when it becomes read-only. It compares
      // before assigning, so setting the same value twice is a no-op and OnReadOnlyChanged fires
      // once per real transition, after the field already holds the new value; an override
      // therefore sees the updated IsReadOnly.
      protected set
      {
        // Update
        if (m_readOnly != value)
        {
          // Assign
          m_readOnly = value;

          // Notify read-only has changed
          OnReadOnlyChanged();
        }
      }
    }

    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibraryMutable()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }

    /// <summary>
    /// Occurs when <see cref="IsReadOnly"/> changes.
    /// </summary>
    protected virtual void OnReadOnlyChanged()
    {
    }

  }
}
