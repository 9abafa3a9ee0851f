namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// The transformers editor support runs over text and cursor position.
  /// </summary>
  public interface ISupportTransformerStack
  {
    bool Transform(ICode code, string text, int position, out string xformedText, out int xformedPosition);
    void Push(ISupportTextTransformer transformer);
    ISupportTextTransformer Pop();
    void Clear();
  }
}
