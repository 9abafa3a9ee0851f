/*
 * Parameter value set that converts values in the incoming direction.
 */
namespace Rhino.Runtime.Code.Execution;

public sealed class ContextInputs : ParamValueSet
{
    public ContextInputs() : base(ConvertDirection.Incoming) { }
}
