// Stand-in for the proxy layer's websocket: a websocket client connected to the licensing server named by the setting.
using System;
using System.Threading;
using WebSocketSharp;

namespace TelteRa.Network
{
  public static partial class Proxy
  {
    public class AuthenticatedProxyWebSocket
    {
      WebSocket _socket;

      public event EventHandler<CloseEventArgs> OnClose;
      public event EventHandler OnOpen;
      public event EventHandler<ErrorEventArgs> OnError;
      public event EventHandler<MessageEventArgs> OnMessage;

      public WebSocketState ReadyState => _socket?.ReadyState ?? WebSocketState.Closed;

      public void Connect(CancellationToken cancelToken, string url)
      {
        cancelToken.ThrowIfCancellationRequested();
        _socket = new WebSocket(Route(new Uri(url)).ToString());
        _socket.Log.Output = (data, file) => { };
        _socket.OnClose += (s, e) => OnClose?.Invoke(this, e);
        _socket.OnOpen += (s, e) => OnOpen?.Invoke(this, e);
        _socket.OnError += (s, e) => OnError?.Invoke(this, e);
        _socket.OnMessage += (s, e) => OnMessage?.Invoke(this, e);
        using (cancelToken.Register(() => _socket.CloseAsync()))
          _socket.Connect();
      }

      public bool Ping() => _socket != null && _socket.Ping();

      public void Close() => _socket?.Close();
    }
  }
}
