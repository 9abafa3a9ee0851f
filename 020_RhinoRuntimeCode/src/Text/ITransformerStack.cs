/*
 * Declares a code's stack of source transformers. Transformers are pushed, popped and cleared per
 * source group and run over the text through Transform. The Convert members map positions and
 * diagnostics found in the transformed text back to the original text. Editor-side transformers
 * are kept apart under Support.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// The source transformers of a code, in a build and a trace group, and those of editor support.
  /// </summary>
  public interface ITransformerStack
  {
    ISupportTransformerStack Support { get; }

    bool Transform(BuildContext context, ICode code, string text, out string xformedSource);
    void Push(SourceGroup group, ITextTransformer transformer);
    ITextTransformer Pop(SourceGroup group);
    void Clear(SourceGroup group);
    void Clear();
    IEnumerable<ITextTransformer> OfSource(BuildKind buildKind);

    /// <summary>
    /// Every conversion can be chosen by build kind or directly by group. Each comes for a single
    /// position or diagnostic and for sequences of either.
    /// </summary>
    TextPosition ConvertPosition(BuildKind buildKind, TextPosition position);
    TextPosition ConvertPosition(SourceGroup group, TextPosition position);
    Diagnostic ConvertPosition(BuildKind buildKind, Diagnostic diagnostic);
    Diagnostic ConvertPosition(SourceGroup group, Diagnostic diagnostic);
    IEnumerable<TextPosition> ConvertPositions(BuildKind buildKind, IEnumerable<TextPosition> positions);
    IEnumerable<TextPosition> ConvertPositions(SourceGroup group, IEnumerable<TextPosition> positions);
    IEnumerable<Diagnostic> ConvertPositions(BuildKind buildKind, IEnumerable<Diagnostic> diagnostics);
    IEnumerable<Diagnostic> ConvertPositions(SourceGroup group, IEnumerable<Diagnostic> diagnostics);
  }
}
