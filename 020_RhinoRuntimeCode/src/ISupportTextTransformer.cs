namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A transformer editor support runs over a code's text and a cursor position before it asks
  /// the language (for completions, say). Returns whether the text changed.
  /// </summary>
  public interface ISupportTextTransformer
  {
    bool Transform(ICode code, string text, int position, out string xformedText, out int xformedPosition);
  }
}
