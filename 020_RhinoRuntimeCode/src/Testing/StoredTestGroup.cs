/*
 * Wraps a library path as a test group whose title is the name GetName takes from its uri.
 */
using System;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTestGroup : LibraryPath
    {
        public string Title { get; }

        public StoredTestGroup(Uri uri) : base(uri)
        {
            Title = uri.GetName();
        }
    }
}
