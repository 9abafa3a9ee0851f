using System.Threading;

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Names a native thread of a language engine together with the managed thread it maps to.
  /// </summary>
  public class ExecThreadIdNative : ExecThreadId
  {
    public ExecThreadIdNative(long nativeThreadId, int managedThreadId) : base(managedThreadId) => NativeThreadId = nativeThreadId;
    public ExecThreadIdNative(long nativeThreadId, Thread thread) : base(thread) => NativeThreadId = nativeThreadId;

    public long NativeThreadId { get; }

    public override bool Equals(ExecThreadId other) =>
      base.Equals(other) && ((ExecThreadIdNative)other).NativeThreadId == NativeThreadId;
    public override int GetHashCode() => base.GetHashCode() ^ NativeThreadId.GetHashCode();
    public override string ToString() => $"Thread {ManagedThreadId} (native {NativeThreadId})";
  }
}
