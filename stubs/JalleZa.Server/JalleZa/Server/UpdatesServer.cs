// Stand-in for the calculation service's real-time hub at "{endPoint}/updates": a SignalR server
// (JSON hub protocol over long polling) on 127.0.0.1 that asks for the bearer token it was given,
// answers the client's handshake and pings, and sends "UpdateMessage(type, project, json)" calls.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace JalleZa.Server
{
  /// <summary>
  /// Serves a loopback HTTP listener on a port taken from a briefly opened TcpListener; Start must
  /// run before clients connect, and Dispose closes every connection and stops it. A negotiate POST
  /// creates connection state stored under its token, which clients then pass as the id query
  /// value. Each GET after a connection's first waits up to 90 seconds on that connection's
  /// semaphore and returns all queued frames. POSTs record the client's messages, the first one
  /// answering the handshake. Broadcast queues frames only for handshaken, open connections,
  /// including a ping every ten seconds.
  /// </summary>
  public class UpdatesServer : IDisposable
  {
    const char RecordSeparator = '\u001e';
    readonly string m_token;
    readonly HttpListener m_listener = new HttpListener();
    readonly ConcurrentDictionary<string, HubConnectionState> m_connections = new ConcurrentDictionary<string, HubConnectionState>();
    readonly ConcurrentQueue<string> m_received = new ConcurrentQueue<string>();
    Timer m_keepAlive;
    volatile bool m_stopped;

    public UpdatesServer(string token)
    {
      m_token = token;
      var probe = new TcpListener(IPAddress.Loopback, 0);
      probe.Start();
      int port = ((IPEndPoint)probe.LocalEndpoint).Port;
      probe.Stop();
      EndPoint = "http://127.0.0.1:" + port;
      m_listener.Prefixes.Add(EndPoint + "/");
    }

    /// <summary>The base address; the hub is at EndPoint + "/updates".</summary>
    public string EndPoint { get; }

    /// <summary>The client versions named by the clients that negotiated a connection.</summary>
    public List<string> ClientVersions { get; } = new List<string>();

    /// <summary>The ids of the connections that finished their handshake and are open.</summary>
    public IList<string> ConnectionIds => m_connections.Values.Where(c => c.Handshaken && !c.Closed).Select(c => c.Id).ToList();

    /// <summary>The hub messages the clients sent, in order.</summary>
    public IList<string> Received => m_received.ToList();

    public void Start()
    {
      m_listener.Start();
      m_keepAlive = new Timer(_ => Broadcast("{\"type\":6}"), null, 10000, 10000);
      Task.Run(AcceptLoop);
    }

    /// <summary>Calls "UpdateMessage" on every open connection.</summary>
    public void SendUpdate(int type, int? project, string message)
    {
      Broadcast(JsonConvert.SerializeObject(new { type = 1, target = "UpdateMessage", arguments = new object[] { type, project, message } }));
    }

    public bool WaitForConnections(int count, int timeoutMilliseconds)
    {
      var end = DateTime.UtcNow.AddMilliseconds(timeoutMilliseconds);
      while (ConnectionIds.Count < count)
      {
        if (DateTime.UtcNow > end) return false;
        Thread.Sleep(10);
      }
      return true;
    }

    void Broadcast(string message)
    {
      foreach (var c in m_connections.Values)
        if (c.Handshaken && !c.Closed) c.Send(message + RecordSeparator);
    }

    async Task AcceptLoop()
    {
      while (!m_stopped)
      {
        HttpListenerContext context;
        try { context = await m_listener.GetContextAsync().ConfigureAwait(false); }
        catch (Exception) { if (m_stopped) return; continue; }
        var _ = Task.Run(() => Handle(context));
      }
    }

    async Task Handle(HttpListenerContext context)
    {
      var request = context.Request;
      var response = context.Response;
      try
      {
        if (request.Headers["Authorization"] != "Bearer " + m_token)
        {
          response.StatusCode = 401;
          return;
        }
        var path = request.Url.AbsolutePath.TrimEnd('/');
        if (path == "/updates/negotiate" && request.HttpMethod == "POST")
        {
          Negotiate(request, response);
          return;
        }
        if (path != "/updates")
        {
          response.StatusCode = 404;
          return;
        }
        HubConnectionState connection;
        var id = request.QueryString["id"];
        if (id == null || !m_connections.TryGetValue(id, out connection))
        {
          response.StatusCode = 404;
          return;
        }
        switch (request.HttpMethod)
        {
          case "GET": await Poll(connection, response).ConfigureAwait(false); break;
          case "POST": Receive(connection, request, response); break;
          case "DELETE": connection.Close(); response.StatusCode = 202; break;
          default: response.StatusCode = 405; break;
        }
      }
      catch (Exception)
      {
        response.StatusCode = 500;
      }
      finally
      {
        try { response.Close(); } catch (Exception) { }
      }
    }

    void Negotiate(HttpListenerRequest request, HttpListenerResponse response)
    {
      var version = request.QueryString["clientVersion"];
      if (version != null) lock (ClientVersions) ClientVersions.Add(version);
      var connection = new HubConnectionState(Guid.NewGuid().ToString("N"), Guid.NewGuid().ToString("N"));
      m_connections[connection.Token] = connection;
      var body = JsonConvert.SerializeObject(new
      {
        connectionId = connection.Id,
        connectionToken = connection.Token,
        negotiateVersion = 1,
        availableTransports = new[] { new { transport = "LongPolling", transferFormats = new[] { "Text" } } }
      });
      Write(response, 200, body);
    }

    async Task Poll(HubConnectionState connection, HttpListenerResponse response)
    {
      if (!connection.Polled)
      {
        // The first poll only confirms the connection.
        connection.Polled = true;
        Write(response, 200, string.Empty);
        return;
      }
      await connection.Signal.WaitAsync(TimeSpan.FromSeconds(90)).ConfigureAwait(false);
      var text = connection.TakeAll();
      if (connection.Closed && text.Length == 0)
      {
        response.StatusCode = 204;
        return;
      }
      Write(response, 200, text);
    }

    void Receive(HubConnectionState connection, HttpListenerRequest request, HttpListenerResponse response)
    {
      string body;
      using (var reader = new StreamReader(request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
      foreach (var message in body.Split(new[] { RecordSeparator }, StringSplitOptions.RemoveEmptyEntries))
      {
        m_received.Enqueue(message);
        var json = JObject.Parse(message);
        if (!connection.Handshaken)
        {
          bool json_protocol = (string)json["protocol"] == "json";
          connection.Send((json_protocol ? "{}" : "{\"error\":\"Only the json protocol is served.\"}") + RecordSeparator);
          connection.Handshaken = json_protocol;
          continue;
        }
        // 6 = ping (nothing to answer), 7 = close.
        if ((int?)json["type"] == 7) connection.Close();
      }
      Write(response, 200, string.Empty);
    }

    static void Write(HttpListenerResponse response, int status, string body)
    {
      var bytes = Encoding.UTF8.GetBytes(body);
      response.StatusCode = status;
      response.ContentType = "application/json";
      response.ContentLength64 = bytes.Length;
      response.OutputStream.Write(bytes, 0, bytes.Length);
    }

    public void Dispose()
    {
      m_stopped = true;
      m_keepAlive?.Dispose();
      foreach (var c in m_connections.Values) c.Close();
      try { m_listener.Stop(); m_listener.Close(); } catch (Exception) { }
    }
  }
}
