// Stand-in for the licensing servers: an HTTP and websocket server on 127.0.0.1 that refuses
// every request (403 and a refusal body) and grants nothing; its websocket logs the clients that
// connect. A test may have discovery answer that the user's evaluation has expired instead.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json;
using WebSocketSharp.Server;

namespace LicensingServer
{
  public class RefusingServer : IDisposable
  {
    /// <summary>The refusal's error code: the user has no licence to lease.</summary>
    public const string RefusalError = "ErrorUserLeaseNoLicenses";
    public const string RefusalMessage = "This licensing server grants no licence.";

    readonly HttpServer _server;
    readonly List<string> _requests = new List<string>();

    public RefusingServer(int port = 0)
    {
      if (port == 0)
      {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
      }
      _server = new HttpServer(IPAddress.Loopback, port);
      _server.Log.Output = (data, file) => { };
      _server.OnGet += (s, e) => Refuse(e);
      _server.OnPost += (s, e) => Refuse(e);
      _server.OnPut += (s, e) => Refuse(e);
      _server.OnDelete += (s, e) => Refuse(e);
      _server.OnHead += (s, e) => Refuse(e);
      foreach (var version in new[] { "v0", "v1" })
        _server.AddWebSocketService<LeaseSocket>("/" + version + "/websocket", socket => socket.Server = this);
      Url = "http://127.0.0.1:" + port + "/";
    }

    /// <summary>
    /// Set by a test: licence discovery then answers that the user's evaluation has expired (the
    /// discovery status 10), naming this expired evaluation key. Nothing is granted either way.
    /// Null: discovery is refused like every other request.
    /// </summary>
    public string ExpiredEvaluationKey { get; set; }

    /// <summary>The server's address, for the LICENSING_SERVER_URL setting.</summary>
    public string Url { get; }

    /// <summary>The requests received, as "METHOD /path?query".</summary>
    public IReadOnlyList<string> Requests { get { lock (_requests) return _requests.ToArray(); } }

    public RefusingServer Start()
    {
      _server.Start();
      return this;
    }

    internal void Log(string request)
    {
      lock (_requests) _requests.Add(request);
    }

    void Refuse(HttpRequestEventArgs e)
    {
      Log(e.Request.HttpMethod + " " + e.Request.RawUrl);
      var response = e.Response;
      var expired_key = ExpiredEvaluationKey;
      if (expired_key != null && e.Request.HttpMethod == "GET" && e.Request.Url.AbsolutePath == "/license/discover")
      {
        Answer(response, HttpStatusCode.OK, new Dictionary<string, object>
        {
          ["status"] = "success",
          ["data"] = new Dictionary<string, object> { ["Status"] = 10, ["ExpiredEvalKey"] = expired_key, ["Message"] = "Your evaluation has expired." },
        });
        return;
      }
      if (e.Request.HttpMethod == "HEAD") { response.StatusCode = (int)HttpStatusCode.Forbidden; response.Close(); return; }
      Answer(response, HttpStatusCode.Forbidden, new Dictionary<string, object>
      {
        ["status"] = "refused",
        ["Error"] = RefusalError,
        ["Message"] = RefusalMessage,
      });
    }

    static void Answer(WebSocketSharp.Net.HttpListenerResponse response, HttpStatusCode status, object answer)
    {
      response.StatusCode = (int)status;
      var body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer));
      response.ContentType = "application/json";
      response.ContentEncoding = Encoding.UTF8;
      response.ContentLength64 = body.Length;
      response.OutputStream.Write(body, 0, body.Length);
      response.Close();
    }

    public void Dispose()
    {
      if (_server.IsListening) _server.Stop();
    }
  }
}
