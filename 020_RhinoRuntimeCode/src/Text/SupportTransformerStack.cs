using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// The support transformers of a code transformer stack. They run oldest pushed first, each
  /// taking the text and position the one before left.
  /// </summary>
  public sealed class SupportTransformerStack : ISupportTransformerStack
  {
    readonly Stack<ISupportTextTransformer> m_stack = new Stack<ISupportTextTransformer>();

    public bool Transform(ICode code, string text, int position, out string xformedText, out int xformedPosition)
    {
      xformedText = null;
      xformedPosition = 0;
      bool hasXform = false;
      foreach (var transformer in m_stack.Reverse())
      {
        if (transformer.Transform(code, text, position, out string xform, out int xformPosition))
        {
          text = xform;
          position = xformPosition;
          hasXform = true;
        }
      }

      if (hasXform)
      {
        xformedText = text;
        xformedPosition = position;
      }
      return hasXform;
    }

    public void Push(ISupportTextTransformer transformer) => m_stack.Push(transformer);
    public ISupportTextTransformer Pop() => m_stack.Pop();
    public void Clear() => m_stack.Clear();
  }
}
