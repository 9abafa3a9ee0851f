/*
 * Hands out cancellation tokens where each request cancels the one before. NextToken and Cancel
 * both cancel the current source and swap in a fresh one under m_lock, so earlier holders see the
 * cancellation while later callers get a live token.
 */
using System;
using System.Threading;

namespace Rhino.Runtime.Code
{
    public class AutoTokenSource : IDisposable
    {
        public CancellationToken Token => m_tsource.Token;

        protected readonly object m_lock = new object();
        protected CancellationTokenSource m_tsource = new CancellationTokenSource();
        protected bool m_disposed;

        public CancellationToken NextToken()
        {
            // After disposal an already-canceled token is returned, so callers stop at once.
            if (m_disposed)
                return new CancellationToken(true);

            lock (m_lock)
            {
                SafeReset();
            }
            return Token;
        }

        public bool TryCancel()
        {
            if (m_disposed)
                return false;

            Cancel();
            return true;
        }

        public void Cancel()
        {
            if (m_disposed)
                throw new ObjectDisposedException(nameof(AutoTokenSource));

            lock (m_lock)
            {
                SafeReset();
            }
        }

        /// <summary>
        /// The old source is canceled before it is disposed so that tokens already handed out
        /// observe the cancellation.
        /// </summary>
        protected void SafeReset()
        {
            m_tsource.Cancel();
            m_tsource.Dispose();
            m_tsource = new CancellationTokenSource();
        }

        public void Dispose()
        {
            m_disposed = true;
            SafeReset();
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}
