/*
 * Defines the errors raised when a run group name is rejected or a run group is started a second
 * time.
 */
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    public class BadRunGroupNameException : ExecuteException
    {
        public BadRunGroupNameException()
            : base("Invalid run group name")
        {}
    }

    public class RunGroupExistsException : ExecuteException
    {
        public BuildKind BuildKind { get; }
        public ContextIdentity ContextId { get; }

        /// <summary>
        /// The message puts the build kind first and the context id in quotes, both through their
        /// ToString output.
        /// </summary>
        public RunGroupExistsException(BuildKind buildKind, ContextIdentity contextId)
            : base(string.Format("{0} group \"{1}\" has already started", buildKind, contextId))
        {
            this.BuildKind = buildKind;
            this.ContextId = contextId;
        }
    }
}
