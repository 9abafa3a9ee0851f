/*
 * A run group that ends by calling Code.EndDebug, passing the context cast to DebugContext when a
 * context is given.
 */
using Rhino.Runtime.Code;

namespace Rhino.Runtime.Code.Execution.Debugging {
  public class DebugGroup : RunGroup {

    public DebugGroup(Code code)
      : base(code) {}

    public DebugGroup(Code code, DebugContext context)
      : base(code, context) {}

    protected override void End(RunContext context) {
      Code.EndDebug((DebugContext) context);
    }

    protected override void End() {
      Code.EndDebug();
    }
  }

}
