/*
 * Represents one stored script as a runnable test that may carry a fixed array of parameterized
 * cases. TryRunTestAsync creates the code from the entry, runs it synchronously or asynchronously
 * as its exec specs say, and pairs the result with the elapsed time.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
    public class StoredTest : StorageEntry
    {
        protected readonly StoredTestCase[] m_testCases;
        public bool HasTestCases => m_testCases.Length > 0;

        public StoredTest(Uri uri) : base(uri)
        {
            m_testCases = Array.Empty<StoredTestCase>();
            // Title already holds the base's value here, and only its extension is dropped.
            Title = Path.GetFileNameWithoutExtension(Title);
            Description = Uri.ToNormPath();
        }

        public StoredTest(Uri uri, StoredTestCase[] testCases) : base(uri)
        {
            m_testCases = testCases;
            // With three cases, a title of test_foo.py becomes "test_foo (3)".
            Title = $"{Path.GetFileNameWithoutExtension(Title)} ({testCases.Length})";
            Description = Uri.ToNormPath();
        }

        public virtual async Task<TimedRunResult> TryRunTestAsync(RunContext context)
        {
            var sw = new Stopwatch();

            sw.Start();

            RunResult result;
            var code = CreateCode();
            // Runs async only when the specs say so. A missing setting defaults to false and runs
            // synchronously.
            if (code.Text.GetExecSpecs().GetAsyncOrDefault(false))
            {
                result = await code.TryRunGetResultAsync(context);
            }
            else
            {
                result = code.TryRunGetResult(context);
            }

            // Elapsed is read before Stop, and it covers creating the code as well as running it.
            var duration = sw.Elapsed;

            sw.Stop();

            return new TimedRunResult(result, duration);
        }

        /// <summary>
        /// Yields the cases in order. With no cases the sequence is empty, matching HasTestCases.
        /// </summary>
        public IEnumerable<StoredTestCase> GetTestCases()
        {
            foreach (var test in m_testCases)
            {
                yield return test;
            }
        }
    }
}
