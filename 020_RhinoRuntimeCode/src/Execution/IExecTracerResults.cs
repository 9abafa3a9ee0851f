namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// What a tracer (debugger, profiler) collected over a run.
  /// </summary>
  public interface IExecTracerResults
  {
  }
}
