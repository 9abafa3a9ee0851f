using System;

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Traits of a member variable shown by a debugger.
  /// </summary>
  [Flags]
  public enum ExecVariableAttribute
  {
    Empty = 0,
    Static = 1,
    Private = 2,
  }
}
