using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents errors that occur when starting or ending a context.
    /// </summary>
    public abstract class ContextException : ExecuteException
    {
        /// <summary>
        /// The context that could not be started or ended, kept so callers can tell which one
        /// failed. The class is abstract, so a handler catches one of the two concrete kinds, or
        /// this base to handle both.
        /// </summary>
        public ContextIdentity ContextId { get; }

        public ContextException(ContextIdentity contextId, string message) 
            : base(message)
        {
            this.ContextId = contextId;
        }
    }

    /// <summary>
    /// Represents errors that occur when attempting to start an exclusive
    /// context while another is allready open.
    /// </summary>
    public sealed class ExclusiveContextException : ContextException
    {
        public ExclusiveContextException(ContextIdentity contextId)
            : base(contextId, "Starting a new context is not allowed")
        {
        }
    }

    /// <summary>
    /// Represents errors that occur when attempting to end a context that
    /// was started by another thread.
    /// </summary>
    public sealed class PrivateContextException : ContextException
    {
        public PrivateContextException(ContextIdentity contextId)
            : base(contextId, "Can not end a context that was not started by this thread")
        {
        }
    }
}
