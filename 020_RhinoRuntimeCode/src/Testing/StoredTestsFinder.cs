/*
 * Decides by title prefix which library paths are test groups and which codes are test fixtures,
 * and wraps each fixture as a StoredTest. A fixture whose created code reports cases becomes one
 * test holding a StoredTestCase per case. Otherwise it becomes a test with no cases. Default is
 * one shared instance, used by the libraries' one-argument constructors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTestsFinder
    {
        protected string m_prefix = "test_";

        public static StoredTestsFinder Default { get; } = new StoredTestsFinder();
        
        public virtual string FormatFileName(string title)
        {
            // Matching ignores case, so Test_Foo is returned unchanged while foo becomes test_foo.
            if (IsTestFileName(title)) return title;

            return m_prefix + title;
        }

        public virtual bool IsTestFileName(string title)
        {
            // A null title is never a test name.
            return title?.StartsWith(m_prefix, StringComparison.InvariantCultureIgnoreCase) ?? false;
        }

        public virtual bool IsTestGroup(ILibraryPath path)
        {
            // A path with no uri has no name and is not a group.
            return (IsTestFileName(path.Uri?.GetName()));
        }

        public virtual bool IsTestFixture(ICode code)
        {
            return IsTestFileName(code.Title) && code.IsExecuteCapable();
        }

        public virtual IEnumerable<StoredTestGroup> GetTestGroups(IEnumerable<ILibraryPath> paths)
        {
            foreach (var path in paths)
            {
                if (IsTestGroup(path)) yield return new StoredTestGroup(path.Uri);
            }
        }

        public virtual IEnumerable<StoredTest> GetTestFixtures(IEnumerable<ICode> codes)
        {
            foreach (var c in codes)
            {
                foreach (var test in GetTestFixtures(c))
                {
                    yield return test;
                }
            }
        }

        public virtual IEnumerable<StoredTest> GetTestFixtures(ICode code)
        {
            if (IsTestFixture(code))
            {
                // Every case reuses the fixture's uri. Each fixture yields exactly one test, and a
                // non-fixture yields nothing.
                if (code.IsTestCapable() && code.TryCreateCode(out Code g) && g.HasTestCases)
                {
                    yield return new StoredTest(code.Uri, g.GetTestCases().Select(tc => new StoredTestCase(code.Uri, tc)).ToArray());
                }
                else
                {
                    yield return new StoredTest(code.Uri);
                }
            }
        }
    }
}
