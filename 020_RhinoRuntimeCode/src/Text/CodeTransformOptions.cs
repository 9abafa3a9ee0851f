namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Options handed to code transformers; transformers that need more derive from it.
  /// </summary>
  public class CodeTransformOptions
  {
    public static CodeTransformOptions Default { get; } = new CodeTransformOptions();
  }
}
