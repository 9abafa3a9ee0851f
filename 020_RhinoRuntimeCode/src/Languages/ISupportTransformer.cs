/*
 * Maps a code's text and position to transformed text and position through out parameters.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Testing;

namespace Rhino.Runtime.Code.Languages;

public interface ISupportTransformer
{
    bool Transform(ICode code, string text, int position, out string xformedText, out int xformedPosition);
}
