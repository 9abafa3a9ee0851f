/*
 * Runs scripts under a QueryProfiler and checks what it records. A minimal query with no required
 * measures and no view is attached before profiling. After a C# run its time-stamp measure spans
 * at least the script's sleep, a Python 3 run counts as one run, and the tracer is detached
 * afterwards. The editor case builds its profile command by reflection, runs an async script and
 * waits until the editor is ready again.
 */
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

    /// <summary>
    /// Declares no measures and offers no view; it only gives the profiler a query whose Result can
    /// be read afterwards.
    /// </summary>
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
      // The script sleeps 50 ms; the 40 ms threshold leaves room for timer resolution in the
      // measured span.
      Assert.True((span.Max - span.Min).ToTimeSpan() >= TimeSpan.FromMilliseconds(40), span.ToString());
      Assert.Equal(TracerState.Detached, profiler.TracerState);
    }

    [Fact]
    public void ProfiledPython3ScriptRecordsItsRun()
    {
      var code = RhinoCode.CreateCode("#! python 3\nx = 1 + 2\n");
      var profiler = new QueryProfiler();
      profiler.Queries.Add(new TimingQuery());
      code.Profiler = profiler;

      code.Profile(new ProfileContext("profiled"));

      Assert.Equal(1, profiler.Results.GetRunCount());
    }

    [Fact]
    public void EditorProfilesAsyncScript()
    {
      EtoPlatform.Start();
      var rce = new RhinoCodeEditor.RCE(new RhinoCodeEditor.RCEOptions { Embedded = true });
      try
      {
        var editor = rce.NewCode("// #! csharp\n// async: true\nSystem.Threading.Thread.Sleep(50);\nConsole.WriteLine(\"profiled\");\n");
        var profiler = new QueryProfiler();
        var query = new TimingQuery();
        profiler.Queries.Add(query);
        editor.Code.Profiler = profiler;

        // The command is not offered by the editor yet: made and attached here.
        var type = typeof(RhinoCodeEditor.RCE).Assembly.GetType("RhinoCodeEditor.Editor.Commands.CodeRunProfileCommand", true);
        var command = (RhinoCodeEditor.Editor.Commands.BaseCommand)Activator.CreateInstance(type, true);
        command.Attach(rce);
        Assert.Equal("Profile (Async)", command.Title);

        command.Execute();
        var until = DateTime.Now.AddSeconds(30);
        // The async command returns before the run ends, so this polls for up to 30 seconds until
        // the editor is ready again.
        while (rce.ActiveState.CurrentState != RhinoCodeEditor.EditorState.Ready && DateTime.Now < until)
          System.Threading.Thread.Sleep(20);

        Assert.Equal(RhinoCodeEditor.EditorState.Ready, rce.ActiveState.CurrentState);
        Assert.Contains("profiled", rce.Console.Output);
        Assert.Empty(rce.Console.Problems);
        Assert.Equal(TracerState.Detached, profiler.TracerState);
        // The run is recorded, so the editor offers the command that needs results.
        Assert.Equal(1, profiler.Results.GetRunCount());
        Assert.True(rce.GetCommand("editor.resetProfilerResults").Enabled);
      }
      finally
      {
        rce.Close();
      }
    }
  }
}
