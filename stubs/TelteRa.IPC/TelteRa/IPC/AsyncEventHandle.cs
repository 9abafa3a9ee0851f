// Stand-in for an event handle shared by copies of a program: Wait takes it, Set gives it back.
using System;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.IPC
{
  public abstract class AsyncEventHandle : IDisposable
  {
    public abstract void Wait();

    public abstract Task WaitAsync(CancellationToken cancelToken);

    public abstract void Set();

    public virtual void Dispose() { }
  }
}
