/*
 * Callback signature invoked with a single debug breakpoint.
 */
namespace Rhino.Runtime.Code.Execution.Debugging
{
	public delegate void DebugBreakpointEventHandler(DebugBreakpoint breakpoint);
}
