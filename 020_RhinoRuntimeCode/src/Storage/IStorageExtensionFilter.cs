/*
 * Storage filter that matches by file extensions and can test a title or a Uri.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Code.Storage;

public interface IStorageExtensionFilter :
    IStorageFilter
{
    IEnumerable<string> Extensions { get; }

    bool Matches(string title);

    bool Matches(Uri uri);
}
