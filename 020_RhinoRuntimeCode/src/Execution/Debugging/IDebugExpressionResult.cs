namespace Rhino.Runtime.Code.Execution.Debugging
{
  /// <summary>
  /// The value a debugger gave for a watch expression, which may expand into the values of its
  /// members.
  /// </summary>
  public interface IDebugExpressionResult
  {
    DebugExpression Expression { get; }
    object Value { get; }
    bool IsModified { get; }
    bool CanExpand { get; }
    IDebugExpressionResult WithValue(object value);
    IDebugExpressionResult[] Expand();
  }
}
