/*
 * Decides where support actions run: on a captured SynchronizationContext, or directly on the
 * caller's thread when there is none. TryInvoke reports whether the action completed without
 * throwing. AsExplicit returns a marked copy, which leaves shared instances such as Empty
 * unchanged.
 */
using System;
using System.Threading;

namespace Rhino.Runtime.Code.Languages
{
    public class SupportRequest
    {
        #region Members

        public bool IsExplicit { get; private set; }
        protected readonly SynchronizationContext m_context;

        #endregion

        #region Creation

        /// <summary>
        /// Falls back to the shared Empty instance when no context is current, so the action then
        /// runs on the calling thread.
        /// </summary>
        public static SupportRequest FromCurrentSynchronizationContext()
        {
            if (SynchronizationContext.Current != null)
            {
                return new SupportRequest(SynchronizationContext.Current);
            }
            return Empty;
        }

        #endregion

        #region Constructors

        public static SupportRequest Empty { get; } = new SupportRequest();
        private SupportRequest() { }

        public SupportRequest(SynchronizationContext context)
        {
            if (context is null)
            {
                throw new ArgumentNullException(nameof(context));
            }

            m_context = context;
        }

        /// <summary>
        /// Builds a new request instead of flagging this one, so Empty and other shared requests
        /// never become explicit.
        /// </summary>
        internal SupportRequest AsExplicit()
        {
            var request = m_context is null 
                ? new SupportRequest() 
                : new SupportRequest(m_context)
            ;

            request.IsExplicit = true;
            return request;
        }

        #endregion

        #region Methods

        public bool TryInvoke(Action action)
        {
            var success = false;
            if (m_context is null)
            {
                return SafeInvoke(action);
            }

            // Send blocks until the delegate finishes, so success is set before it is returned.
            m_context.Send(_ =>
            {
                success = SafeInvoke(action);
            }, null);
            return success;
        }

        /// <summary>
        /// Every exception from the action is swallowed and reported only as false.
        /// </summary>
        protected bool SafeInvoke(Action action)
        {
            try
            {
                action();
                return true;
            }
            catch
            {
                return false;
            }
        }

        #endregion
    }
}
