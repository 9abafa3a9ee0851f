/*
 * Exposes the base debug scope in this namespace, passing code, name or context and invoke
 * straight through.
 */
namespace Rhino.Runtime.Code.Execution.Debugging;

public sealed class DebugScope
: Rhino.Runtime.Code.DebugScope
{
    public DebugScope(Code code, string name, bool invoke = false)
    : base(code, name, invoke)
    {
    }

    public DebugScope(Code code, DebugContext context, bool invoke = false)
    : base(code, context, invoke)
    {
    }
}
