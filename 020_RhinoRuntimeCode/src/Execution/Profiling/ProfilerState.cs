/*
 * The two states a profiler connection can be in: Connected or Disconnected.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
    public enum ProfilerState { Connected, Disconnected }
}
