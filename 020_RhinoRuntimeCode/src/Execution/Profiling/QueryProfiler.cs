using System.Collections.Generic;
using Rhino.Runtime.Code.Execution.Profiling.Measures;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Profiler that records every traced frame into query results: each entry holds the run and
  /// context, plus the time stamp and whatever measures the added queries require.
  /// </summary>
  public sealed class QueryProfiler : Profiler
  {
    public QueryProfiler() : base(new QueryProfilerData())
    {
    }

    /// <summary>
    /// Queries fed by this profiler; each gets a result view over the recorded entries.
    /// </summary>
    public override IQueryCollection Queries => ((QueryProfilerData)m_dataStream).Results;
  }

  /// <summary>
  /// Profile data kept in <see cref="ProfileResults"/>.
  /// </summary>
  sealed class QueryProfilerData : ProfilerData
  {
    public ProfileResults Results { get; } = new ProfileResults().WithDefaultMeasures(new IMeasure[] { new TimeStampMeasure() });

    public override void Begin() => Results.Begin();

    public override void BeginContextGroup(ContextIdentity context) => Results.BeginContextGroup(context);

    public override void BeginContext(ContextIdentity context) => Results.BeginContext(context);

    public override void Trace(ExecFrame frame) => Results.ComputeMeasures(frame);

    public override void EndContext(ContextIdentity context) => Results.EndContext(context);

    public override void End() => Results.End();

    public override void Reset() => Results.Reset();

    public override int GetRunCount() => Results.GetResultView().GetRunCount();

    public override ContextIdentity GetLastContext() => Results.GetResultView().GetLastContext();

    public override ContextIdentity GetLastContext(int run) => Results.GetResultView().GetLastContext(run);

    public override IEnumerable<ContextIdentity> GetContexts(int run) => Results.GetResultView().GetContexts(run);
  }
}
