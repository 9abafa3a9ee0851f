/*
 * Base for wrappers that hold a reader. Dispose calls an empty overridable hook and leaves the
 * wrapped reader undisposed.
 */
using System;

namespace Rhino.Runtime.Code.Serialization
{
  public abstract class ProxyReader<TReader> : IDisposable where TReader : IReader
  {
    protected readonly TReader m_reader;
    protected ProxyReader(TReader reader)
    {
      m_reader = reader;
    }
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    protected virtual void Dispose(bool disposing) { }
  }
}
