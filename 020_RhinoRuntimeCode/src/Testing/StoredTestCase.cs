/*
 * Narrows a stored test to one of its cases. Running it passes a context carrying that case, and
 * equality also compares the case.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTestCase : StoredTest
    {
        public TestCase TestCase { get; }

        public StoredTestCase(Uri uri, TestCase testCase) : base(uri)
        {
            TestCase = testCase;
            // For a case titled a, test_foo.py gives "test_foo (a)".
            Title    = Path.GetFileNameWithoutExtension(Title) + " (" + TestCase.Title + ")";
            Description = Uri.ToNormPath();
        }

        public override Task<TimedRunResult> TryRunTestAsync(RunContext context)
        {
            return base.TryRunTestAsync(context.WithTestCase(TestCase));
        }

        public override bool Equals(ICode other)
        {
            if (base.Equals(other))
            {
                if (other is StoredTestCase test)
                {
                    // Two null cases match, and a null case never matches a set one.
                    if (TestCase is null) return test.TestCase is null;
                    return TestCase.Equals(test.TestCase);
                }

                // Any other code that passed the base check counts as equal.
                return true;
            }

            return false;
        }
    }
}
