using System;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Testing
{
    /// <summary>
    /// A <see cref="RunResult"/> type for persisting the results of a specific test run.
    /// </summary>
    public class StoredTestResult : RunResult
    {
        /// <summary>
        /// A zero-length test result.
        /// </summary>
        public static StoredTestResult Empty { get; } = new StoredTestResult();

        /// <summary>
        /// The duration of time the test result took to compute.
        /// </summary>
        public TimeSpan Duration { get; } = TimeSpan.Zero;

        /// <inheritdoc cref="StoredTestResult()"/>
        protected StoredTestResult() { }

        /// <inheritdoc cref="StoredTestResult(RunResult, TimeSpan)"/>
        public StoredTestResult(RunResult result, TimeSpan duration) : base(result)
        {
            Duration = duration;
        }

        /// <summary>
        /// Returns a string representing the duration of this test result.
        /// </summary>
        /// <returns>A duration string.</returns>
        public string GetDuration()
        {
            var result = new System.Text.StringBuilder();
            if (Duration.TotalMinutes >= 1)
            {
                // Total minutes are truncated, so hours fold into minutes rather than getting
                // their own unit; 90 minutes prints as "90m".
                result.Append((long)Duration.TotalMinutes);
                result.Append("m ");
            }
            // Seconds appear only when non-zero, while milliseconds always print, so exactly 2
            // minutes gives "2m 0ms" and 61.5 seconds gives "1m 1s 500ms".
            if (Duration.Seconds > 0)
            {
                result.Append(Duration.Seconds);
                result.Append("s ");
            }
            result.Append(Duration.Milliseconds);
            result.Append("ms");
            return result.ToString();
        }

        public static StoredTestResult operator &(StoredTestResult left, StoredTestResult right)
        {
            // Combines the base results with RunResult's & and adds the two durations, so chained
            // results accumulate total time.
            return new StoredTestResult((RunResult)left & (RunResult)right, left.Duration + right.Duration);
        }
    }
}
