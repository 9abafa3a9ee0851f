namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Where a variable shown by a debugger comes from.
  /// </summary>
  public enum ExecVariableKind
  {
    FrameVariable,
    Member,
    Item,
    Global,
  }
}
