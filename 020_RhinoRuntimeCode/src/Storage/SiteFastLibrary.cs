using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// Defines an abstract base class that provides optimized, read-only access to
  /// remote, e.g. site or web, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibrary<TCode>
      : SiteFastLibrary<ILibraryPath, TCode>
      where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibrary()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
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
  /// Defines an abstract base class that provides optimized, read-only access to
  /// remote, e.g. site or web, storage that uses <see cref="ILibraryPath"/> paths.
  /// </summary>
  /// <typeparam name="TPath">The library's respective path type.</typeparam>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibrary<TPath, TCode>
      : SiteFastLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode>
      where TPath : class, ILibraryPath where TCode : Template
  {
    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibrary()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri, querySpec)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, querySpec, code)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, querySpec, collection)
    {
    }

  }

  /// <summary>
  /// Defines an abstract base class that provides optimized, read-only access to
  /// remote, e.g. site or web, storage.
  /// </summary>
  /// <typeparam name="TShelf">The library's respective shelf type.</typeparam>
  /// <typeparam name="TPath">The library's respective path type.</typeparam>
  /// <typeparam name="TCode">The code type.</typeparam>
  public abstract class SiteFastLibrary<TShelf, TPath, TCode>
      : FastLibrary<TShelf, TPath, TCode>,
        IStorageSiteFastLibrary<TShelf, TPath, TCode>
      where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : Template
  {
    /// <inheritdoc />
    protected bool m_enumerateHidden;

    /// <inheritdoc />
    protected LanguageSpec m_spec = LanguageSpec.Any;

    /// <inheritdoc cref="IStorageSiteLibrary.IsHidden(ILibraryPath)" />
    public abstract bool IsHidden(TPath path);

    /// <inheritdoc cref="IStorageSiteLibrary.IsHidden(ICode)" />
    public abstract bool IsHidden(TCode code);

    /// <inheritdoc />
    protected abstract Task LockAndExpandPath(TPath path, CancellationToken token);

    /// <inheritdoc />
    protected abstract Task LockAndExpandPath(TPath path, ILibraryFilter filter, CancellationToken token);

    /// <inheritdoc />
    protected abstract Task LockAndReducePath(TPath path);

    /// <summary>
    /// Gets or sets a value indicating whether paths and codes for which <see cref="IsHidden(TPath)"/> is true get enumerated.
    /// </summary>
    public bool EnumerateHidden
    {
      // Reading is a plain field access with no lock or expansion; it reflects the last value
      // passed to the setter, which starts as false.
      get => m_enumerateHidden;

      // Only a real change does anything. The order matters: the field is assigned first, then
      // OnEnumerateHiddenChanged runs, then OnLibraryChanged, which starts a reduce of the root
      // path before forwarding the notification. Listeners of the library change therefore see the
      // new flag and a root that is being collapsed, so previously expanded folders are
      // re-expanded with hidden entries shown or filtered under the new setting. Setting the same
      // value twice causes no reduce and no notifications.
      set
      {
        // Update
        if (m_enumerateHidden != value)
        {
          // Enumerate hidden
          m_enumerateHidden = value;

          // Notify enumerate hidden changed
          OnEnumerateHiddenChanged();

          // Notify library changed
          OnLibraryChanged();
        }
      }
    }

    /// <inheritdoc />
    [DataConstructor]
    protected SiteFastLibrary()
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri)
        : this(baseUri, LanguageSpec.Any)
    {
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec)
        : base(baseUri)
    {
      // Assign
      m_spec = querySpec;
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, TCode code)
        : base(baseUri, new[] { code })
    {
      // Assign
      m_spec = querySpec;
    }

    /// <inheritdoc />
    protected SiteFastLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection)
        : base(baseUri, collection)
    {
      // Assign
      m_spec = querySpec;
    }

    /// <inheritdoc />
    public override async Task Expand(TPath path, CancellationToken token)
    {
      // Safely expand
      await LockAndExpandPath(path, token);
    }

    /// <inheritdoc />
    public override async Task Expand(TPath path, ILibraryFilter filter, CancellationToken token)
    {
      // Safely expand
      await LockAndExpandPath(path, filter, token);
    }

    /// <inheritdoc />
    public override async Task Reduce(TPath path)
    {
      // Safely reduce
      await LockAndReducePath(path);
    }

    /// <inheritdoc />
    bool IStorageSiteLibrary.IsHidden(ILibraryPath path)
    {
      // Check path
      if (path is TPath codePath)
      {
        // Pass - Has value
        return IsHidden(codePath);
      }

      // Path must be a TPath, throw
      throw new ArgumentTypeException(nameof(path), typeof(TPath));
    }

    /// <inheritdoc />
    bool IStorageSiteLibrary.IsHidden(ICode code)
    {
      // Check code
      if (code is TCode codeTargeted)
      {
        // Pass - Has value
        return IsHidden(codeTargeted);
      }

      // Code must be a TCode, throw
      throw new ArgumentTypeException(nameof(code), typeof(TCode));
    }

    /// <inheritdoc />
    protected override IEnumerable<TCode> SafeGetCodes()
    {
      // Pass
      return m_codes.Where(c => m_spec.Matches(c.LanguageSpec));
    }

    /// <inheritdoc />
    protected override void OnLibraryChanged()
    {
      // Synchronize
      LockAndReducePath(m_rootPath);

      // Pass notification
      base.OnLibraryChanged();
    }

    /// <summary>
    /// Occurs when <see cref="EnumerateHidden"/> changes.
    /// </summary>
    protected virtual void OnEnumerateHiddenChanged()
    {
    }

  }
}
