/*
 * Sealed run scope that passes code, context and invoke unchanged to its base.
 */
namespace Rhino.Runtime.Code.Execution;

public sealed class RunScope
: Rhino.Runtime.Code.RunScope
{
    public RunScope(Code code, RunContext context, bool invoke = false)
    : base(code, context, invoke)
    {
    }
}
