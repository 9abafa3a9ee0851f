// Stand-in for the lease server's websocket: logs each client that connects.
using WebSocketSharp.Server;

namespace LicensingServer
{
  class LeaseSocket : WebSocketBehavior
  {
    internal RefusingServer Server;

    protected override void OnOpen()
    {
      Server.Log("WEBSOCKET " + Context.RequestUri.PathAndQuery);
    }
  }
}
