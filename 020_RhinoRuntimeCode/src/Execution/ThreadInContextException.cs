/*
 * Exception raised when a thread that already has a context is given another one; the message
 * names both.
 */
namespace Rhino.Runtime.Code.Execution;

public sealed class ThreadInContextException : ContextException
{
	public ThreadInContextException(int threadId, ContextIdentity contextId)
		: base(contextId, string.Format("Thread ({0}) already has context {1}", threadId, contextId))
	{
	}
}
