/*
 * Defines four outcome values: success, busy runtime, save failure and execution failure.
 */
namespace Rhino.Runtime.Code.Execution
{
    public enum ExecResult
    {
        Success,
        RuntimeBusy,
        SaveError,
        ExecError
    }
}
