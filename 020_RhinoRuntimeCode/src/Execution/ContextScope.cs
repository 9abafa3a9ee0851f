/*
 * Base for disposable scopes that tie one Code to a context. Subclasses put their teardown in
 * Dispose(bool), and the public Dispose always calls it with true.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class ContextScope<TContext> : IDisposable
        where TContext : ExecuteContext
    {
        protected readonly Code m_code;

        public TContext Context { get; }

        public ContextScope(Code code)
        {
            m_code = code;
        }

        public ContextScope(Code code, TContext context)
            : this(code)
        {
            Context = context;
        }

        #region IDisposable

        protected abstract void Dispose(bool disposing);

        public void Dispose()
        {
            Dispose(true);
            // No finalizer is declared here, so this only stops one that a subclass might add.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
