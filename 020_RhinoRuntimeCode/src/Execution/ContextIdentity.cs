using System.Diagnostics;
using System.Threading;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents unique aspects an execution context. Identities are used by context
/// trackers to coordinate resources, record performance, and document testing.
/// </summary>
public class ContextIdentity : IComparable<ContextIdentity>, IEquatable<ContextIdentity>
{
	/// <summary>
	/// Gets an empty context id.
	/// </summary>
	public static ContextIdentity Empty { get; } =
		new(Guid.Empty, string.Empty);

	/// <summary>
	/// Gets a short identity for a build and no runs.
	/// </summary>
	public static ContextIdentity NoRuns { get; } =
		new(Guid.Empty, "No Runs");
	/// <summary>
	/// Gets a context identity to represent an unknown item.
	/// </summary>
	public static ContextIdentity Unknown { get; } =
		new(Guid.Empty, "<Unknown>");

	/// <summary>
	/// Gets the unique identification (GUID string) of the context id.
	/// </summary>
	public Guid Id { get; protected set; }
	/// <summary>
	/// Gets the name of the context.
	/// </summary>
	public string Name { get; protected set; } = string.Empty;

	/// <summary>
	/// Gets the creation time of the context id.
	/// </summary>
	public DateTime TimeStamp { get; protected set; } = DateTime.UtcNow;

	/// <summary>
	/// Chains to the public constructor, which sets Name and a fresh Guid, then replaces the Guid;
	/// the shared identities above all get Guid.Empty this way.
	/// </summary>
	protected ContextIdentity(Guid id, string name)
		: this(name)
	{
		Id = id;
	}

	/// <summary>
	/// Returns a new <see cref="ContextIdentity"/> with a unique <see cref="Guid"/>.
	/// </summary>
	/// <param name="name">An optional name for the context identification.</param>
	public ContextIdentity(string name = null)
	{
		// A new Guid per instance makes identities unequal even when their names match.
		Id = Guid.NewGuid();
		Name = name ?? string.Empty;
	}

	// ---- user-application overrides ----

	/// <summary>
	/// Returns a new <see cref="ExecThreadId"/> that corresponds with
	/// <i>the current managed thread</i>.
	/// </summary>
	/// <returns></returns>
	public virtual ExecThreadId GetThreadId()
	{
		var thread = Thread.CurrentThread;
		// Captures whichever thread is calling, not the thread the context was created on.
		return new(thread);
	}

	/// <summary>
	/// Returns a new <see cref="ExecThreadId"/> that corresponds with
	/// <paramref name="threadId"/> of a managed thread.
	/// </summary>
	/// <param name="threadId">A value equal to <see cref="Thread.ManagedThreadId"/>
	/// of a managed thread.</param>
	/// <returns></returns>
	public virtual ExecThreadId GetThreadId(int threadId)
	{
		return new(threadId);
	}

	/// <summary>
	/// Returns a new <see cref="ExecThreadId"/> that corresponds with
	/// an instance phsically tied to a managed thread.
	/// </summary>
	/// <param name="thread">An active managed thread.</param>
	/// <returns></returns>
	public virtual ExecThreadId GetThreadId(Thread thread)
	{
		return new(thread);
	}

	/// <summary>
	/// Returns a new <see cref="ExecThreadIdNative"/> that corresponds with
	/// <i>the current managed thread</i> and <paramref name="nativeThreadId"/> of
	/// a native OS thread.
	/// </summary>
	/// <param name="nativeThreadId">The managed thread identifier of a native thread.</param>
	/// <returns></returns>
	public virtual ExecThreadIdNative GetThreadIdNative(long nativeThreadId)
	{
		// Pairs the native id with the thread making this call.
		return new(nativeThreadId, Thread.CurrentThread);
	}

	/// <summary>
	/// Returns a new <see cref="ExecThreadIdNative"/> that corresponds with
	/// <paramref name="nativeThreadId"/> and <paramref name="managedThreadId"/>.
	/// </summary>
	/// <param name="nativeThreadId">The managed thread identifier of a native thread.</param>
	/// <param name="managedThreadId">The managed thread identifier of a managed thread.</param>
	/// <returns></returns>
	public virtual ExecThreadIdNative GetThreadIdNative(
		long nativeThreadId,
		int managedThreadId)
	{
		return new ExecThreadIdNative(nativeThreadId, managedThreadId);
	}

	/// <summary>
	/// Returns a new <see cref="ExecThreadIdNative"/> that corresponds with
	/// native OS thread and the active managed thread.
	/// </summary>
	/// <param name="nativeThreadId">The managed thread identifier of a native thread.</param>
	/// <param name="thread">An active managed thread.</param>
	/// <returns></returns>
	public virtual ExecThreadIdNative GetThreadIdNative(
		long nativeThreadId,
		Thread thread)
	{
		return new(nativeThreadId, thread);
	}

	/// <summary>
	/// Returns a new <see cref="ExecFrameId"/> using just a string name.
	/// </summary>
	/// <param name="name"></param>
	/// <returns></returns>
	public virtual ExecFrameId GetFrameId(string name)
	{
		return new ExecFrameId(name);
	}

	public virtual ExecFrameId GetFrameId(StackFrame stackFrame)
	{
		return new(stackFrame);
	}

	// ---- inherited overrides ----
	public static bool operator !=(ContextIdentity left, ContextIdentity right)
	{
		return !(left == right);
	}
	public static bool operator ==(ContextIdentity left, ContextIdentity right)
	{
		// Two nulls are equal; a null on the left never equals an instance.
		return left is null
			? right is null
			: left.Equals(right);
	}

	public virtual int CompareTo(ContextIdentity other)
	{
		// Orders by Id alone; null sorts before every instance.
		return other is null ? 1 : Id.CompareTo(other.Id);
	}

	/// <summary>
	/// Equality and hashing use only Id, so Name and TimeStamp are ignored and Empty, NoRuns and
	/// Unknown all equal one another.
	/// </summary>
	public virtual bool Equals(ContextIdentity other)
	{
		return other is not null && Id.Equals(other.Id);
	}

	public override bool Equals(object obj)
	{
		if (obj is null) return false;
		if (ReferenceEquals(this, obj)) return true;
		// An object that is not a ContextIdentity yields null here and so compares unequal.
		return Equals(obj as ContextIdentity);
	}

	public override int GetHashCode()
	{
		return Id.GetHashCode();
	}

	public override string ToString()
	{
		// Formats as the name followed by the Guid in parentheses; an empty name leaves a leading
		// space.
		return $"{Name} ({Id})";
	}
}
