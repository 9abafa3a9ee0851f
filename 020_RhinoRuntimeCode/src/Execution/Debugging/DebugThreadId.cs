/*
 * A key that pairs a context identity with an execution thread id; two keys are equal when both
 * parts are equal.
 */
using System;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;

namespace Rhino.Runtime.Code.Execution.Debugging {
  public class DebugThreadId : IEquatable<DebugThreadId>{
    public static DebugThreadId Empty { get; } = new DebugThreadId(ContextIdentity.Empty, ExecThreadId.Empty);

    public ContextIdentity Id { get; protected set; }
    public ExecThreadId ThreadId { get; protected set; }

    protected DebugThreadId() {
    }

    public DebugThreadId(ContextIdentity contextId, ExecThreadId threadId) {
      Id = contextId;
      ThreadId = threadId;
    }

    public virtual bool Equals(DebugThreadId other) {
      if (other == null)
        return false;

      return Id == other.Id && ThreadId == other.ThreadId;
    }

    public override bool Equals(object obj) {
      if (obj == null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      return Equals(obj as DebugThreadId);
    }

    /// <summary>
    /// The hash uses only ThreadId. This stays consistent with Equals, since equal keys share it.
    /// Keys from different contexts with the same thread id get the same hash but still compare
    /// unequal.
    /// </summary>
    public override int GetHashCode() {
      return ThreadId.GetHashCode();
    }
  }
}
