/*
 * Declares the base transform contract, where a build context, code and input text yield an output
 * string and a bool result.
 */
#region Usings

using Rhino.Runtime.Code.Execution;

#endregion

namespace Rhino.Runtime.Code.Text
{
    public interface ICodeTransformer
    {
        /// <summary>
        /// Because xformedText is an out parameter, every implementation must assign it, even when
        /// returning false.
        /// </summary>
        bool Transform(
            BuildContext context,
            ICode code,
            string text,
            out string xformedText,
            CodeTransformOptions options
        );
    }
}
