/*
 * Progress sink that ignores every report, for callers that need no output.
 */
using System;

namespace Rhino.Runtime.Code
{
    public sealed class SilentProgressReporter : IProgress<ProgressReport>
    {
        public void Report(ProgressReport report) { }
    }
}
