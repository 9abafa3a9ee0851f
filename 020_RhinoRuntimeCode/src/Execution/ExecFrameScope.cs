/*
 * Source of a frame's slots and of expression evaluation against them.
 */
namespace Rhino.Runtime.Code.Execution;

public abstract class ExecFrameScope
{
    public abstract IEnumerable<ExecSlot> GetSlots();

    public abstract bool TryEval(ExecExpression expression, out ExecValue result);
}
