using System;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Provides the ability to create writer objects that execute arbitrary code when IWriter methods are
    /// executed.
    /// </summary>
    /// <typeparam name="TWriter">The writer being proxied.</typeparam>
    public abstract class ProxyWriter<TWriter> : IDisposable where TWriter: IWriter
    {
        /// <summary>
        /// The writer that this object is proxying.
        /// </summary>
        protected readonly TWriter m_writer;

        /// <summary>
        /// Initializes a new instance of the ProxyWriter class.
        /// </summary>
        /// <param name="writer">The writer that this object will proxy.</param>
        protected ProxyWriter(TWriter writer)
        {
            // The field is readonly, so the proxied writer is fixed for this object's lifetime.
            // Disposing the proxy does not dispose this writer; a derived class that owns it must
            // do that in Dispose(bool).
            m_writer = writer;
        }

        #region IDispose

        /// <summary>
        /// Dispose pattern.
        /// </summary>
        public void Dispose()
        {
            // Derived cleanup belongs in Dispose(bool); true means it is being called explicitly
            // rather than from a finalizer.
            Dispose(true);
            // This is called after cleanup, so a throwing Dispose(bool) leaves any finalizer a
            // derived class may add still registered.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Allows derived classes to define any custom Dispose code.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing) { }

        #endregion
    }
}
