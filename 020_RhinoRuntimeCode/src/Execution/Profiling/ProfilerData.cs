/*
 * Abstract profiling store that is both written and read. Profiler feeds it begin, context, trace
 * and end calls, and the same object answers queries about how many runs were recorded and which
 * contexts each run saw.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  public abstract class ProfilerData : IProfileDataStream, IProfileData, IExecTracerResults
  {
    public abstract void Begin();

    public abstract void BeginContext(ContextIdentity context);

    public abstract void BeginContextGroup(ContextIdentity context);

    public abstract void Trace(ExecFrame frame);

    public abstract void EndContext(ContextIdentity context);

    public abstract void End();

    public abstract void Reset();

    public abstract int GetRunCount();

    public abstract ContextIdentity GetLastContext();

    public abstract ContextIdentity GetLastContext(int run);

    public abstract IEnumerable<ContextIdentity> GetContexts(int run);
  }
}
