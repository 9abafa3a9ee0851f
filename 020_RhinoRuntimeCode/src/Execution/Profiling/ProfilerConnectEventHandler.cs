/*
 * Delegate type for handlers that receive a Guid id and an IProfiler.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public delegate void ProfilerConnectEventHandler(Guid id, IProfiler profiler);
}
