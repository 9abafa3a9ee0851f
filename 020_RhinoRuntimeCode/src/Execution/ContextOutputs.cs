/*
 * Outgoing parameter value set with reset-on-conversion-error turned on.
 */
namespace Rhino.Runtime.Code.Execution;

public sealed class ContextOutputs : ParamValueSet
{
    public ContextOutputs() : base(ConvertDirection.Outgoing)
    {
        ResetOnConvertError = true;
    }
}
