using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  /// <summary>
  /// Concrete implementation of a <see cref="StoredMutableDirectoryLibrary{TCode}"/>
  /// using <see cref="StorageEntry"/> as the <see cref="TCode"/>.
  /// </summary>
  public class StoredMutableDirectoryLibrary : StoredMutableDirectoryLibrary<StorageEntry>
  {
    /// <summary>
    /// Default `de-serialization` constructor.
    /// </summary>
    [DataConstructor]
    protected StoredMutableDirectoryLibrary()
    {
    }

    /// <summary>
    /// Default constructor.
    /// </summary>
    /// <param name="directoryUri">Local code directory `Uri`.</param>
    public StoredMutableDirectoryLibrary(Uri directoryUri)
      : base(directoryUri, Languages.LanguageSpec.Any)
    {
    }

    /// <summary>
    /// Uses the default storage timeout of the generic base.
    /// </summary>
    public StoredMutableDirectoryLibrary(Uri directoryUri, Languages.LanguageSpec languageSpec)
      : base(directoryUri, languageSpec)
    {
    }

    /// <inheritdoc />
    protected override StorageEntry CreateEntry(Uri path)
    {
      // Each file becomes a plain StorageEntry for its path.
      return new StorageEntry(path);
    }
  }

  /// <summary>
  /// Base support for a local path directory library <see cref="IStorageSiteLibrary" />,
  /// Using a <see cref="Uri"/> path of type `file`.
  /// See also, <seealso cref="StoredMutableFastDirectoryLibrary{TCode}"/>
  /// </summary>
  /// <typeparam name="TCode"><see cref="ICode" /> type.</typeparam>
  public abstract class StoredMutableDirectoryLibrary<TCode> : StoredDirectoryLibrary<TCode>, IStorageSiteMutableLibrary
    where TCode : Template
  {
    /// <summary>
    /// Timeout passed to every storage operation; the default is 3.
    /// </summary>
    private readonly int _timeout;

    /// <summary>
    /// Default `de-serialization` constructor.
    /// </summary>
    [DataConstructor]
    protected StoredMutableDirectoryLibrary()
    {
    }

    /// <summary>
    /// Default constructor.
    /// </summary>
    /// <param name="directoryUri">Local code directory `Uri`.</param>
    /// <param name="languageSpec">A language specification for all stored `Uri` endpoint types.</param>
    /// <param name="timeout">Storage operation timeout.</param>
    public StoredMutableDirectoryLibrary(Uri directoryUri, Languages.LanguageSpec languageSpec, int timeout = 3)
      : base(directoryUri, languageSpec)
    {
      _timeout = timeout;
    }

    /// <inheritdoc />
    public virtual bool Add(ICode code)
    {
      // The explicit interface cast calls the Create extension with this library's timeout.
      return ((IStorageSiteMutableLibrary)this).Create(code, _timeout);
    }

    /// <inheritdoc />
    public virtual bool Add(IEnumerable<ICode> codes)
    {
      // Every code is tried even after a failure; the result is true only if all of them succeed.
      var result = true;
      foreach (var code in codes)
        result &= ((IStorageSiteMutableLibrary)this).Create(code, _timeout);
      return result;
    }

    /// <inheritdoc />
    public virtual bool Move(Uri uri, Uri newUri)
    {
      // Move and Remove both use the same timeout as Add.
      return StorageSiteExtensions.Move(this, uri, newUri, _timeout);
    }

    /// <inheritdoc />
    public virtual bool Remove(Uri uri)
    {
      return StorageSiteExtensions.Remove(this, uri, _timeout);
    }
  }
}
