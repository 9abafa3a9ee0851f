/*
 * Concrete fast directory library whose entries are StorageEntry objects built directly from each
 * file Uri; both public constructors pass 3 as the base's third argument, and the one-argument
 * form uses LanguageSpec.Any.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Linq;

namespace Rhino.Runtime.Code.Storage.Local
{
  public class StoredFastDirectoryLibrary : StoredFastDirectoryLibrary<StorageEntry>
  {
    [DataConstructor]
    protected StoredFastDirectoryLibrary() : base() {}

    public StoredFastDirectoryLibrary(Uri directoryUri) : base(directoryUri, LanguageSpec.Any, 3) {}
    public StoredFastDirectoryLibrary(Uri directoryUri, LanguageSpec languageSpec) : base(directoryUri, languageSpec, 3) {}

    protected override StorageEntry CreateEntry(Uri path)
    {
      return new StorageEntry(path);
    }
  }
}
