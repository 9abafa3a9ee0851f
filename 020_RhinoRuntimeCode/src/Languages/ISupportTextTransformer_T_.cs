/*
 * Declares a language-level text transform that takes typed options, extending the non-generic
 * ISupportTextTransformer.
 */
#region Usings

#endregion

namespace Rhino.Runtime.Code.Languages
{
    public interface
        ISupportTextTransformer<TOptions> : ISupportTextTransformer
    {
        bool Transform(
            ICode code,
            string text,
            TOptions options,
            out string xformedText
        );
    }
}
