/*
 * Resolves further detail for one completion item, using the same request, code, position and
 * options as completion.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Editing;

namespace Rhino.Runtime.Code.Languages;

public interface ISupportResolve
{
    CompletionInfo ResolveCompletion(SupportRequest request, Code code, int position, CompletionInfo completion, CompleteOptions options);
}
