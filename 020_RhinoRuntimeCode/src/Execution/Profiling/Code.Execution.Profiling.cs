/*
 * Declares a profiler as an execution tracer that exposes results, a set of queries, and update
 * and reset events. It also declares a data stream with matching begin, trace and end calls and a
 * reset.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Execution.Profiling
{
  public delegate void ProfilerEventHandler(IProfiler profiler);

  public interface IProfileData : IExecTracerResults
  {
    int GetRunCount();
    ContextIdentity GetLastContext();
    ContextIdentity GetLastContext(int run);
    IEnumerable<ContextIdentity> GetContexts(int run);
  }

  /// <summary>
  /// BeginContextGroup, BeginContext, Trace and EndContext mirror the IExecTracer methods and are
  /// wrapped by an outer Begin and End.
  /// </summary>
  public interface IProfileDataStream : IProfileData, IExecTracerResults
  {
    void Begin();
    void BeginContextGroup(ContextIdentity context);
    void BeginContext(ContextIdentity context);
    void Trace(ExecFrame frame);
    void EndContext(ContextIdentity context);
    void End();

    void Reset();
  }
  public interface IProfiler : IExecTracer
  {
    event ProfilerEventHandler Updated;
    event ProfilerEventHandler Resetted;

    IProfileData Results { get; }

    /// <summary>
    /// Queries fed by this profiler; a profiled run measures nothing without one.
    /// </summary>
    IQueryCollection Queries { get; }

    void Reset();
  }
}
#pragma warning restore CS1591, CS1572, CS1573
