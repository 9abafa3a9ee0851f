/*
 * Identifies the thread a frame ran on by its managed thread id, with -1 meaning no thread.
 * Equality also requires the same concrete type, so a derived id never equals a base id with the
 * same number.
 */
using System;
using System.Threading;

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Names the managed thread a frame ran on.
  /// </summary>
  public class ExecThreadId : IEquatable<ExecThreadId>
  {
    public static ExecThreadId Empty { get; } = new ExecThreadId(-1);

    public ExecThreadId(int managedThreadId) => ManagedThreadId = managedThreadId;
    /// <summary>
    /// A null thread maps to -1, the same id Empty holds.
    /// </summary>
    public ExecThreadId(Thread thread) : this(thread?.ManagedThreadId ?? -1) { }

    public int ManagedThreadId { get; }

    public virtual bool Equals(ExecThreadId other) =>
      other is not null && other.GetType() == GetType() && ManagedThreadId == other.ManagedThreadId;
    public override bool Equals(object obj) => Equals(obj as ExecThreadId);
    public override int GetHashCode() => ManagedThreadId.GetHashCode();
    public override string ToString() => $"Thread {ManagedThreadId}";
  }
}
