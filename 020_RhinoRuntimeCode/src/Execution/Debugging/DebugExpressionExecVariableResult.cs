/*
 * Wraps an ExecVariable as a debug result and takes its expandability from the variable. Expand
 * builds one child result per child variable, each named by that child's own identifier, and
 * returns an empty array when the variable cannot expand.
 */
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Debugging
{
  public sealed class DebugExpressionExecVariableResult : DebugExpressionResult<DebugExpressionExecVariableResult, ExecVariable>
  {
    public DebugExpressionExecVariableResult(ExecVariable variable) : base(new DebugExpression(variable.Id.Identifier), variable, variable.CanExpand) { }
    public DebugExpressionExecVariableResult(DebugExpression expression, ExecVariable variable) : base(expression, variable, variable.CanExpand) { }

    public override DebugExpressionExecVariableResult[] Expand()
    {
      if (Result.CanExpand)
      { return Result.Expand().Select(v => new DebugExpressionExecVariableResult(v)).ToArray(); }
      return System.Array.Empty<DebugExpressionExecVariableResult>();
    }
  }
}
