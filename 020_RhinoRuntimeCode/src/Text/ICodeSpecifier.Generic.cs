namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// A specifier of one result type.
  /// </summary>
  public interface ICodeSpecifier<out TResult> : ICodeSpecifier
    where TResult : CodeSpecifierResult
  {
    new TResult Specify(ICode code);
  }
}
