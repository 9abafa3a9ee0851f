/*
 * Tests RhinoMath.Integrate over an interval, a curve, a pair of intervals and a surface, each
 * with a known answer. Each command runs the same four cases: the overload without a token, the
 * overload with CancellationToken.None, a run that cancels itself after five integrand
 * evaluations, and a slow run that Esc cancels, or a two-second timer in scripted mode. Every
 * integrand calls IntegrateTestUtils.OnIntegrandEvaluation with a shared IntegrateTestContext.
 * That call counts evaluations, adds delay and fires cancellation, and the Report methods later
 * read the results.
 */
using System;
using System.Threading;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Per-run state passed to the integrand as its context object. EvaluationCount is written from
  /// whichever thread runs the integration.
  /// </summary>
  class IntegrateTestContext
  {
    public CancellationTokenSource CancelSource;
    public int CancelAfterEvaluations;        // 0 = never cancel
    public int SleepMillisecondsPerEvaluation; // 0 = run as fast as CPU allows
    public int EvaluationCount;
  }

  static class IntegrateTestUtils
  {
    /// <summary>
    /// Silently ignores a null or foreign context, so the runs that pass null still work.
    /// Interlocked keeps the count exact if the integrator calls the integrand from another thread.
    /// Cancel fires only when the count equals CancelAfterEvaluations exactly, so a value of 0
    /// never triggers it.
    /// </summary>
    public static void OnIntegrandEvaluation(object context)
    {
      var ctx = context as IntegrateTestContext;
      if (ctx == null)
        return;

      int n = Interlocked.Increment(ref ctx.EvaluationCount);

      if (ctx.SleepMillisecondsPerEvaluation > 0)
        Thread.Sleep(ctx.SleepMillisecondsPerEvaluation);

      if (ctx.CancelSource != null && n == ctx.CancelAfterEvaluations)
        ctx.CancelSource.Cancel();
    }

    public static void ReportValue(string name, double result, double expected, double errorBound)
    {
      // The allowed error is the reported bound but at least 1e-6. For example, if absError is
      // 1e-12, a result of 2.0000005 still passes against 2.0.
      bool pass = Math.Abs(result - expected) <= Math.Max(errorBound, 1e-6);
      RhinoApp.WriteLine($"  {name}: result = {result}, expected = {expected}, error bound = {errorBound} -> {(pass ? "PASS" : "FAIL")}");
    }

    public static void ReportCanceled(string name, double result, IntegrateTestContext ctx)
    {
      // To pass, the result must be NaN and there must be no evaluation after the one that
      // requested cancel. With a limit of 5, a sixth call would fail the test.
      bool pass = double.IsNaN(result) && ctx.EvaluationCount == ctx.CancelAfterEvaluations;
      RhinoApp.WriteLine($"  {name}: result = {result}, integrand evaluations = {ctx.EvaluationCount} (cancel requested at {ctx.CancelAfterEvaluations}) -> {(pass ? "PASS" : "FAIL")}");
    }

    /// <summary>
    /// The calculation runs on a worker task while the main thread loops on RhinoApp.Wait, so the
    /// app keeps processing events, such as the Esc handler, until the task ends. The handler is
    /// removed in finally.
    /// </summary>
    public static void RunEscapeCancelTest(string name, RunMode mode, int sleepMillisecondsPerEvaluation, Func<CancellationToken, IntegrateTestContext, double> calculation)
    {
      using (var cts = new CancellationTokenSource())
      {
        var ctx = new IntegrateTestContext { SleepMillisecondsPerEvaluation = sleepMillisecondsPerEvaluation };

        EventHandler escapeHandler = (s, e) => cts.Cancel();
        RhinoApp.EscapeKeyPressed += escapeHandler;
        try
        {
          // A scripted run has no keyboard, so cancellation comes from a two-second timer instead.
          if (mode == RunMode.Scripted)
            cts.CancelAfter(2000); // scripted runs can't simulate an Esc key press
          else
            RhinoApp.WriteLine($"  {name}: slow integration running, press Esc to cancel...");

          var sw = System.Diagnostics.Stopwatch.StartNew();
          var task = System.Threading.Tasks.Task.Run(() => calculation(cts.Token, ctx));
          while (!task.IsCompleted)
            RhinoApp.Wait();
          sw.Stop();

          // The task has already completed, so Result does not block. Only a cancelled run is
          // graded: it passes when the result is NaN.
          double result = task.Result;
          if (cts.IsCancellationRequested)
            RhinoApp.WriteLine($"  {name}: canceled, {ctx.EvaluationCount} integrand evaluations, {sw.ElapsedMilliseconds} ms, result = {result} -> {(double.IsNaN(result) ? "PASS" : "FAIL")}");
          else
            RhinoApp.WriteLine($"  {name}: not canceled, ran to completion ({ctx.EvaluationCount} evaluations, {sw.ElapsedMilliseconds} ms), result = {result}");
        }
        finally
        {
          RhinoApp.EscapeKeyPressed -= escapeHandler;
        }
      }
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestIntegrate1D : Command
  {
    public override string EnglishName => "TestIntegrate1D";

    /// <summary>
    /// The integral of sin t over [0, π] is 2. The integrand ignores limitDirection.
    /// </summary>
    static double Integrand(object context, int limitDirection, double t)
    {
      IntegrateTestUtils.OnIntegrandEvaluation(context);
      return Math.Sin(t);
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var limits = new Interval(0, Math.PI); // integral is 2.0
      RhinoApp.WriteLine("{0}:", EnglishName);

      double absError;
      var result = RhinoMath.Integrate(Integrand, null, limits, 1e-8, 1e-10, out absError);
      IntegrateTestUtils.ReportValue("no token", result, 2.0, absError);

      result = RhinoMath.Integrate(Integrand, null, limits, 1e-8, 1e-10, CancellationToken.None, out absError);
      IntegrateTestUtils.ReportValue("token, no cancel", result, 2.0, absError);

      using (var cts = new CancellationTokenSource())
      {
        // Tighter tolerances than in the earlier runs; cancel is requested inside the fifth
        // evaluation.
        var ctx = new IntegrateTestContext { CancelSource = cts, CancelAfterEvaluations = 5 };
        result = RhinoMath.Integrate(Integrand, ctx, limits, 1e-10, 1e-12, cts.Token, out absError);
        IntegrateTestUtils.ReportCanceled("cancel mid-calculation", result, ctx);
      }

      // Tolerances of 1e-14 and a 100 ms sleep per evaluation make the run slow enough to cancel
      // by hand.
      IntegrateTestUtils.RunEscapeCancelTest("Esc cancel", mode, 100,
        (token, ctx) => RhinoMath.Integrate(Integrand, ctx, limits, 1e-14, 1e-15, token, out _));

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestIntegrate1DCurve : Command
  {
    public override string EnglishName => "TestIntegrate1DCurve";

    /// <summary>
    /// The integrand is a constant 1 over a curve. The expected value is π, the length of a half
    /// circle of radius 1.
    /// </summary>
    static double Integrand(object context, int limitDirection, double t)
    {
      IntegrateTestUtils.OnIntegrandEvaluation(context);
      return 1.0;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Curve halfCircle = new Arc(Plane.WorldXY, 1.0, Math.PI).ToNurbsCurve();
      RhinoApp.WriteLine("{0}:", EnglishName);

      double absError;
      var result = RhinoMath.Integrate(Integrand, null, halfCircle, 1e-8, 1e-10, out absError);
      IntegrateTestUtils.ReportValue("no token", result, Math.PI, absError);

      result = RhinoMath.Integrate(Integrand, null, halfCircle, 1e-8, 1e-10, CancellationToken.None, out absError);
      IntegrateTestUtils.ReportValue("token, no cancel", result, Math.PI, absError);

      using (var cts = new CancellationTokenSource())
      {
        var ctx = new IntegrateTestContext { CancelSource = cts, CancelAfterEvaluations = 5 };
        result = RhinoMath.Integrate(Integrand, ctx, halfCircle, 1e-10, 1e-12, cts.Token, out absError);
        IntegrateTestUtils.ReportCanceled("cancel mid-calculation", result, ctx);
      }

      IntegrateTestUtils.RunEscapeCancelTest("Esc cancel", mode, 100,
        (token, ctx) => RhinoMath.Integrate(Integrand, ctx, halfCircle, 1e-14, 1e-15, token, out _));

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestIntegrate2D : Command
  {
    public override string EnglishName => "TestIntegrate2D";

    static double Integrand(object context, int limitDirection, double s, double t)
    {
      IntegrateTestUtils.OnIntegrandEvaluation(context);
      return Math.Sin(s) * Math.Sin(t);
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The integrand factors into two single integrals, each equal to 2, so the double integral
      // is 2 × 2 = 4.
      var limits1 = new Interval(0, Math.PI); // integral is 4.0
      var limits2 = new Interval(0, Math.PI);
      RhinoApp.WriteLine("{0}:", EnglishName);

      double absError;
      var result = RhinoMath.Integrate(Integrand, null, limits1, limits2, 1e-8, 1e-10, out absError);
      IntegrateTestUtils.ReportValue("no token", result, 4.0, absError);

      result = RhinoMath.Integrate(Integrand, null, limits1, limits2, 1e-8, 1e-10, CancellationToken.None, out absError);
      IntegrateTestUtils.ReportValue("token, no cancel", result, 4.0, absError);

      using (var cts = new CancellationTokenSource())
      {
        var ctx = new IntegrateTestContext { CancelSource = cts, CancelAfterEvaluations = 5 };
        result = RhinoMath.Integrate(Integrand, ctx, limits1, limits2, 1e-10, 1e-12, cts.Token, out absError);
        IntegrateTestUtils.ReportCanceled("cancel mid-calculation", result, ctx);
      }

      // Uses only 5 ms per evaluation, against 100 ms in the single-variable tests.
      IntegrateTestUtils.RunEscapeCancelTest("Esc cancel", mode, 5,
        (token, ctx) => RhinoMath.Integrate(Integrand, ctx, limits1, limits2, 1e-14, 1e-15, token, out _));

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestIntegrate2DSurface : Command
  {
    public override string EnglishName => "TestIntegrate2DSurface";

    static double Integrand(object context, int limitDirection, double s, double t)
    {
      IntegrateTestUtils.OnIntegrandEvaluation(context);
      return 1.0;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The integrand is a constant 1 over a 2 by 3 planar surface, so the expected area is 2 × 3
      // = 6.
      var surface = new PlaneSurface(Plane.WorldXY, new Interval(0, 2.0), new Interval(0, 3.0)); // area is 6.0
      RhinoApp.WriteLine("{0}:", EnglishName);

      double absError;
      var result = RhinoMath.Integrate(Integrand, null, surface, 1e-8, 1e-10, out absError);
      IntegrateTestUtils.ReportValue("no token", result, 6.0, absError);

      result = RhinoMath.Integrate(Integrand, null, surface, 1e-8, 1e-10, CancellationToken.None, out absError);
      IntegrateTestUtils.ReportValue("token, no cancel", result, 6.0, absError);

      using (var cts = new CancellationTokenSource())
      {
        var ctx = new IntegrateTestContext { CancelSource = cts, CancelAfterEvaluations = 5 };
        result = RhinoMath.Integrate(Integrand, ctx, surface, 1e-10, 1e-12, cts.Token, out absError);
        IntegrateTestUtils.ReportCanceled("cancel mid-calculation", result, ctx);
      }

      IntegrateTestUtils.RunEscapeCancelTest("Esc cancel", mode, 150,
        (token, ctx) => RhinoMath.Integrate(Integrand, ctx, surface, 1e-14, 1e-15, token, out _));

      return Result.Success;
    }
  }
}
