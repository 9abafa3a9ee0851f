using System;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Profiling;
using Rhino.Runtime.Code.Execution.Profiling.Measures;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptProfilerTests
  {
    static ScriptProfilerTests() => ScriptRuntime.Start();

    sealed class TimingQuery : Query
    {
      public override QueryIdentity Id { get; } = new QueryIdentity("Timing", "tests.timing.query");
      public override IMeasure[] RequiredMeasures { get; } = new IMeasure[0];
      public override bool CanView<TControl>() => false;
      public override IQueryViewContext<TControl> View<TControl>(QueryViewOptions options, QueryViewFilters filters, QueryViewTheme theme) => null;
    }

    [Fact]
    public void ProfiledScriptGetsItsRunTimed()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nSystem.Threading.Thread.Sleep(50);\n");
      var profiler = new QueryProfiler();
      var query = new TimingQuery();
      profiler.Queries.Add(query);
      code.Profiler = profiler;

      var context = new ProfileContext("profiled");
      code.Profile(context);

      var span = query.Result.GetMeasure<TimeStampMeasure>().ComputeRangeByContext(context.Id);
      Assert.True((span.Max - span.Min).ToTimeSpan() >= TimeSpan.FromMilliseconds(40), span.ToString());
      Assert.Equal(TracerState.Detached, profiler.TracerState);
    }
  }
}
