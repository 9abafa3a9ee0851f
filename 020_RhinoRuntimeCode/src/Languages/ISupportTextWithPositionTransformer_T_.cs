/*
 * Declares a typed-options text transform that takes a position with the input text and returns
 * one with the output.
 */
#region Usings

#endregion

namespace Rhino.Runtime.Code.Languages
{
    public interface
        ISupportTextWithPositionTransformer<TOptions> : ISupportTextTransformer
    {
        bool Transform(
            ICode code,
            string text,
            int position,
            TOptions options,
            out string xformedText,
            out int xformedPosition
        );
    }
}
