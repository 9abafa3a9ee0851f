/*
 * A run context fixed to the Debug build kind. Its exception writer skips DebugStopException, so
 * stopping a debug session is not written out like a failure.
 */
using System;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Values;

namespace Rhino.Runtime.Code.Execution.Debugging {

  public class DebugContext : RunContext {

    /// <summary>
    /// Returns false for a debug stop, so callers see it as not written; every other exception goes
    /// to the base writer.
    /// </summary>
    public override bool TryWriteException(Exception exception) {
      if (exception is DebugStopException)
        return false;

      return base.TryWriteException(exception);
    }

    public DebugContext(bool defaultOutputStream = false, bool defaultErrorStream = false)
      : base(BuildKind.Debug, defaultOutputStream, defaultErrorStream) { }

    public DebugContext(string name, bool defaultOutputStream = false, bool defaultErrorStream = false)
      : base(BuildKind.Debug, name, defaultOutputStream, defaultErrorStream) { }

    public DebugContext(ContextIdentity contextId, bool defaultOutputStream = false, bool defaultErrorStream = false)
      : base(BuildKind.Debug, contextId, defaultOutputStream, defaultErrorStream) { }

    /// <summary>
    /// The copying constructors take everything from the source, then override BuildKind to Debug.
    /// </summary>
    public DebugContext(RunContext context)
      : base(context) {
      BuildKind = BuildKind.Debug;
    }

    public DebugContext(BuildContext context)
      : base(context) {
      BuildKind = BuildKind.Debug;
    }

    public DebugContext(BuildOptions options)
      : base(options) {
      BuildKind = BuildKind.Debug;
    }
  }

}
