// Stand-in for the lease server's websocket: knows the lease each client connected with and can void it.
using System;
using System.Collections.Generic;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WebSocketSharp;
using WebSocketSharp.Server;

namespace LicensingServer
{
  class LeaseSocket : WebSocketBehavior
  {
    internal RefusingServer Server;

    protected override void OnOpen()
    {
      Server.Log("WEBSOCKET " + Context.RequestUri.PathAndQuery);
      lock (Server.Sockets) Server.Sockets.Add(this);
    }

    protected override void OnClose(CloseEventArgs e)
    {
      lock (Server.Sockets) Server.Sockets.Remove(this);
    }

    internal void VoidLease(bool autoRenegotiate)
    {
      // The lease is a token whose middle part is base64url JSON naming the product and group.
      var lease = Context.QueryString["lease"] ?? "";
      var parts = lease.Split('.');
      JObject claims = null;
      if (parts.Length == 3)
      {
        var payload = parts[1].Replace('-', '+').Replace('_', '/');
        payload = payload.PadRight(payload.Length + (4 - payload.Length % 4) % 4, '=');
        claims = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(payload)));
      }
      var message = new Dictionary<string, object>
      {
        ["Command"] = "cmdLeaseVoid",
        ["ProductId"] = claims?.Value<string>("productId"),
        ["GroupId"] = claims?.Value<string>("groupId"),
        ["AutoRenegotiate"] = autoRenegotiate,
        ["Message"] = "Your lease was voided: " + RefusingServer.RefusalMessage,
      };
      Send(JsonConvert.SerializeObject(message));
    }
  }
}
