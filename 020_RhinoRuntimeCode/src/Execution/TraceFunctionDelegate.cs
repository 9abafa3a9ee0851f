/*
 * Callback shape for tracing that receives an execution event with its frame.
 */
namespace Rhino.Runtime.Code.Execution
{
    public delegate void TraceFunctionDelegate(ExecEvent execEvent, ExecFrame execFrame);
}
