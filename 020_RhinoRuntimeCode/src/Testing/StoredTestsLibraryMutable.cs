/*
 * Gives a mutable storage site library the same test-only view. Roots and prefixed paths become
 * StoredTestGroup values, Finder turns fixture codes into StoredTest and discards the rest, and
 * every traversal is rebuilt through CreateShelf. Its read members mirror StoredTestsLibrary step
 * for step, differing only in the wrapped library and base types.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using Rhino.Runtime.Code.Exceptions;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTestsLibraryMutable : 
        AnySiteProxyLibraryMutable<StoredTestShelf, StoredTestGroup, StoredTest>,
        IStoredTestsLibrary
    {
        /// <summary>
        /// Supplied once at construction. The one-argument constructor uses
        /// StoredTestsFinder.Default.
        /// </summary>
        public StoredTestsFinder Finder { get; }

        public StoredTestsLibraryMutable(IStorageSiteLibraryMutable library) : this(library, StoredTestsFinder.Default){}

        public StoredTestsLibraryMutable(IStorageSiteLibraryMutable library, StoredTestsFinder finder) : base(library)
        {
            Finder = finder;
        }

        /// <summary>
        /// Each path is tested twice, so a root with a prefixed name produces two groups, while
        /// other non-prefixed paths are dropped.
        /// </summary>
        public override IEnumerable<StoredTestGroup> GetPaths()
        {
            foreach (var path in m_library.GetPaths())
            {
                if (path.IsRoot)
                {
                    yield return new StoredTestGroup(path.Uri);
                }

                if (Finder.IsTestGroup(path))
                {
                    yield return new StoredTestGroup(path.Uri);
                }
            }
        }

        /// <summary>
        /// Children are requested from the wrapped library with the group as the parent path.
        /// </summary>
        public override IEnumerable<StoredTestGroup> GetPaths(StoredTestGroup group)
        {
            foreach (var path in m_library.GetPaths(group))
            {
                if (path.IsRoot)
                {
                    yield return new StoredTestGroup(path.Uri);
                }

                if (Finder.IsTestGroup(path))
                {
                    yield return new StoredTestGroup(path.Uri);
                }
            }
        }

        /// <summary>
        /// Nothing is filtered until enumeration, and each pass over the result asks Finder again.
        /// </summary>
        public override IEnumerable<StoredTest> GetCodes()
        {
            return Finder.GetTestFixtures(m_library.GetCodes());
        }

        public override IEnumerable<StoredTest> GetCodes(StoredTestGroup path)
        {
            return Finder.GetTestFixtures(m_library.GetCodes(path));
        }

        public override StoredTestShelf Traverse()
        {
            return CreateShelf(m_library.Traverse());
        }

        public override StoredTestShelf Traverse(StoredTestGroup path)
        {
            return CreateShelf(m_library.Traverse(path));
        }

        public override StoredTestShelf Traverse(ILibraryFilter filter)
        {
            return CreateShelf(m_library.Traverse(filter));
        }

        public override StoredTestShelf Traverse(StoredTestGroup path, ILibraryFilter filter)
        {
            return CreateShelf(m_library.Traverse(path, filter));
        }

        /// <summary>
        /// Only the first wrapped fixture counts. A found code that fails IsTestFixture gives null,
        /// the same as no match.
        /// </summary>
        public override StoredTest FindCode(ICode code)
        {
            var find = m_library.FindCode(code);
            if (find is { }) 
                return Finder.GetTestFixtures(find).FirstOrDefault();

            return null;
        }
        
        public override StoredTest FindCode(Guid id)
        {
            var find = m_library.FindCode(id);
            if (find is { }) 
                return Finder.GetTestFixtures(find).FirstOrDefault();

            return null;
        }

        /// <summary>
        /// Unlike GetPaths, child paths here are filtered by GetTestGroups alone, so a non-prefixed
        /// root child is dropped, while the parent path is wrapped unconditionally. Building the
        /// lists runs Finder once, at shelf creation.
        /// </summary>
        protected virtual StoredTestShelf CreateShelf(ILibraryShelf shelf)
        {
            var sPath = new StoredTestGroup(shelf.Path.Uri);
            var sPaths = new List<StoredTestGroup>(Finder.GetTestGroups(shelf.GetPaths()));
            var sCodes = new List<StoredTest>(Finder.GetTestFixtures(shelf.GetCodes()));
            return new StoredTestShelf(sPath, sPaths, sCodes);
        }
    }
}
