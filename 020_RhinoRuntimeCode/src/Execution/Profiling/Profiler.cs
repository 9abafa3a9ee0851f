/*
 * Base profiler that records execution into a ProfilerData stream and reports progress through
 * events. Attach and Detach toggle the tracer state and call Begin or End on the stream only when
 * the state actually changes, so repeated calls do nothing. Trace passes each frame to the stream
 * and raises Updated, and the context calls go straight to the stream. Results exposes that same
 * stream object.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
  public abstract class Profiler : IProfiler, IExecTracer
  {
    protected ProfilerData m_dataStream;
    /// <summary>
    /// Only Trace takes this lock, so frames arriving from several threads reach the stream one at
    /// a time.
    /// </summary>
    protected readonly object m_profilerLock = new object();

    public bool CanTrace { get; protected set; } = true;

    public TracerState TracerState { get; protected set; } = TracerState.Detached;

    public abstract IQueryCollection Queries { get; }

    protected Profiler(ProfilerData dataStream)
    {
      m_dataStream = dataStream;
    }

    public event ExecTracerAttachedEventHandler Attached;
    public event ExecTracerEventHandler Detached;

    public void Trace(ExecFrame frame)
    {
      lock (m_profilerLock)
      {
        m_dataStream.Trace(frame);
        Updated?.Invoke(this);
      }
    }

    public void Attach(System.Guid id)
    {
      if (TracerState.Attached == TracerState)
        return;

      m_dataStream.Begin();
      TracerState = TracerState.Attached;
      Attached?.Invoke(id, this);
    }

    public void Detach()
    {
      if (TracerState.Detached == TracerState)
        return;

      m_dataStream.End();
      TracerState = TracerState.Detached;
      Detached?.Invoke(this);
    }

    public void BeginContextGroup(ContextIdentity contextId)
    {
      m_dataStream.BeginContextGroup(contextId);
    }

    public void BeginContext(ContextIdentity contextId)
    {
      m_dataStream.BeginContext(contextId);
    }

    public void EndContext(ContextIdentity contextId)
    {
      m_dataStream.EndContext(contextId);
    }

    public event ProfilerEventHandler Updated;
    public event ProfilerEventHandler Resetted;

    public IProfileData Results => m_dataStream;

    public void Reset()
    {
      if (TracerState.Detached == TracerState)
      {
        // This is skipped while attached, so data from a trace in progress is never cleared and
        // Resetted is not raised.
        m_dataStream.Reset();
        Resetted?.Invoke(this);
      }
    }
  }
}
