/*
 * Orders library paths by the endpoint title of their URI; titles sharing a first character are
 * ordered by length, shorter first.
 */
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code;

public class LibraryPathSorterByUriEndpoint : IComparer<ILibraryPath>
{
    public int Compare(ILibraryPath x, ILibraryPath y)
    {
        var te1 = x.Uri.GetEndpointTitle();
        var te2 = y.Uri.GetEndpointTitle();

        if (te1[0] == te2[0])
            return te1.Length.CompareTo(te2.Length);

        return te1.CompareTo(te2);
    }
}
