// Stand-in for the calculation service's real-time hub: one client connection and what waits to be
// sent to it.
using System.Collections.Generic;
using System.Threading;

namespace JalleZa.Server
{
  internal class HubConnectionState
  {
    internal HubConnectionState(string id, string token) { Id = id; Token = token; }

    internal string Id { get; }
    internal string Token { get; }
    internal bool Polled;
    internal bool Handshaken;
    internal bool Closed;
    internal readonly Queue<string> Outgoing = new Queue<string>();
    internal readonly SemaphoreSlim Signal = new SemaphoreSlim(0);

    internal void Send(string frame)
    {
      lock (Outgoing) Outgoing.Enqueue(frame);
      Signal.Release();
    }

    internal void Close()
    {
      Closed = true;
      Signal.Release();
    }

    internal string TakeAll()
    {
      lock (Outgoing)
      {
        var text = string.Concat(Outgoing);
        Outgoing.Clear();
        return text;
      }
    }
  }
}
