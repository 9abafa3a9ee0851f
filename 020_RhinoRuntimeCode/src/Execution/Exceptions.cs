using System;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// This <see cref="Exception"/> is thrown when a debug scope with <see cref="ContextId"/> already exists.
    /// </summary>
    public class DebugScopeExistsException
    : ExecuteException
    {
        /// <summary>
        /// The <see cref="ContextIdentity.Name"/> of riptide runtime run-context
        /// </summary>
        /// 
        public ContextIdentity ContextId { get; }
        /// <summary>
        /// ContextId keeps the identity so callers can tell which debug scope was already active.
        /// </summary>
        public DebugScopeExistsException(ContextIdentity contextId)
            : base(string.Format("Debug scope \"{0}\" has already started", contextId))
        {
            // Stored after the message is built, so the message and the property always name the
            // same context.
            ContextId = contextId;
        }
    }

    /// <summary>
    /// This <see cref="Exception"/> is thrown when a file is being loaded and expected to be an
    /// managed assembly but is not.
    /// </summary>
    public class InvalidAssemblyFileException
    : ExecuteException
    {
        /// <summary>
        /// The message starts with the given path, so an empty path yields a message with no file
        /// name.
        /// </summary>
        public InvalidAssemblyFileException(string path)
            : base(path + " is not an assembly file")
        {
        }
    }

    /// <summary>
    /// This <see cref="Exception"/> is thrown when instructed to stop a <see cref="DebugScope"/>,
    /// and no debug scope is active.
    /// </summary>
    public class NoDebugScopeException
    : ExecuteException
    {
        /// <summary>
        /// Takes no arguments because there is no scope whose identity could be reported.
        /// </summary>
        public NoDebugScopeException()
            : base("No debug scope exists to stop")
        {
        }
    }

    /// <summary>
    /// This <see cref="Exception"/> is thrown when instructed to stop a <see cref="ProfileScope"/>,
    /// and no profile scope is active.
    /// </summary>
    public class NoProfileScopeException
    : ExecuteException
    {
        /// <summary>
        /// Mirrors NoDebugScopeException for profile scopes; the message is fixed.
        /// </summary>
        public NoProfileScopeException()
            : base("No profile scope exists to stop")
        {
        }
    }

    /// <summary>
    /// This <see cref="Exception"/> is thrown when a profile scope with context already exists.
    /// </summary>
    public class ProfileScopeExistsException
    : ExecuteException
    {
        /// <summary>
        /// The <see cref="ContextIdentity.Name"/> of riptide runtime run-context
        /// </summary>
        /// 
        public ContextIdentity ContextId { get; }
        /// <summary>
        /// Same shape as DebugScopeExistsException, but raised when a profile scope for this
        /// context is already running.
        /// </summary>
        public ProfileScopeExistsException(ContextIdentity contextId)
            : base(string.Format("Profile scope \"{0}\" has already started", contextId))
        {
            ContextId = contextId;
        }
    }
}
