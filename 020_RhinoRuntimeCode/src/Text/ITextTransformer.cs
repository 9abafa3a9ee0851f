using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Rewrites the source of a code before it builds. Returns whether the text changed.
  /// </summary>
  public interface ITextTransformer
  {
    bool Transform(BuildContext context, ICode code, string text, out string xformedText);

    /// <summary>
    /// Maps positions in the rewritten text back, or null when positions do not move.
    /// </summary>
    ITextPositionConverter PositionConverter { get; }
  }
}
