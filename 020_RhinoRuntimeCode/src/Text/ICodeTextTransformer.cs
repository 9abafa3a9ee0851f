/*
 * Binds ICodeTransformer to a CodeTransformOptions subtype, so implementers also expose a
 * Transform overload taking TOptions directly.
 */
#region Usings

using Rhino.Runtime.Code.Execution;

#endregion

namespace Rhino.Runtime.Code.Text
{
    public interface ICodeTextTransformer<TOptions>
        : ICodeTextTransformer,
            ICodeTransformer
        where TOptions : CodeTransformOptions
    {
        /// <summary>
        /// Takes the same parameters as ICodeTransformer.Transform, with options narrowed to
        /// TOptions.
        /// </summary>
        bool Transform(
            BuildContext context,
            ICode code,
            string text,
            out string xformedText,
            TOptions options
        );
    }
}
