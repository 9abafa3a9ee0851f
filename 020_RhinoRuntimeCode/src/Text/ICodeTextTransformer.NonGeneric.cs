using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// A transformer of the text a code holds (as opposed to the source it builds).
  /// </summary>
  public interface ICodeTextTransformer : ICodeTransformer
  {
  }
}
