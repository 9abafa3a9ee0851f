/*
 * Adds a read-only PositionConverter to the ICodeTransformer contract.
 */
#region Usings

using Rhino.Runtime.Code.Execution;

#endregion

namespace Rhino.Runtime.Code.Text
{
    public interface ICodeSourceTransformer : ICodeTransformer
    {
        ITextPositionConverter PositionConverter { get; }
    }
}
