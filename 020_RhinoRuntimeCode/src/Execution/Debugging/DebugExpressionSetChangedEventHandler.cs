/*
 * Signature for handlers that receive the changed DebugExpressionSet.
 */
namespace Rhino.Runtime.Code.Execution.Debugging
{
  public delegate void DebugExpressionSetChangedEventHandler(DebugExpressionSet expressions);
}
