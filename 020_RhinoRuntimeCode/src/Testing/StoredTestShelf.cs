/*
 * Holds one traversal result of test groups and stored tests, passing every argument unchanged to
 * the base shelf.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTestShelf : LibraryShelf<StoredTestGroup, StoredTest>
    {
        public StoredTestShelf(StoredTestGroup path, IEnumerable<StoredTestGroup> paths, IEnumerable<StoredTest> codes) : base(path, paths, codes) { }
    }
}
