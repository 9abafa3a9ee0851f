/*
 * A library whose contents can be written: codes are added, moved or removed by Uri, each call
 * reporting success as a bool, with IsReadOnly exposed alongside.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Serialization;

using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage
{
  public interface IStoredLibrary : ILibrary
  {
    bool IsReadOnly { get; }
    bool Add(IEnumerable<ICode> codes);
    bool Add(ICode code);
    bool Move(Uri uri, Uri newUri);
    bool Remove(Uri uri);
  }
}
