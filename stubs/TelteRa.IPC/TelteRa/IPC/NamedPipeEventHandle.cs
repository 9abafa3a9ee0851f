// Stand-in for the event handle named after a pipe: every handle of one name in this process
// shares one lock (the copies of the program run in one process here).
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.IPC
{
  public class NamedPipeEventHandle : AsyncEventHandle
  {
    static readonly Dictionary<string, SemaphoreSlim> s_handles = new Dictionary<string, SemaphoreSlim>();
    readonly SemaphoreSlim _handle;

    public NamedPipeEventHandle(string name, TimeSpan pollInterval)
    {
      Name = name;
      lock (s_handles)
      {
        if (!s_handles.TryGetValue(name, out _handle))
          s_handles[name] = _handle = new SemaphoreSlim(1, 1);
      }
    }

    public string Name { get; }

    public override void Wait() => _handle.Wait();

    public override Task WaitAsync(CancellationToken cancelToken) => _handle.WaitAsync(cancelToken);

    public override void Set() => _handle.Release();
  }
}
