// Stand-in for the accounts manager's proxy-aware network layer. Here there is no proxy and no
// outside network: every request goes to the licensing server this machine runs, whose address
// is the LICENSING_SERVER_URL setting (environment), http://127.0.0.1:8019/ when unset.
using System;
using System.Net.Http;

namespace TelteRa.Network
{
  public static partial class Proxy
  {
    public const string ServerSetting = "LICENSING_SERVER_URL";

    /// <summary>The licensing server every request goes to.</summary>
    public static Uri Server
    {
      get
      {
        var setting = Environment.GetEnvironmentVariable(ServerSetting);
        return new Uri(string.IsNullOrWhiteSpace(setting) ? "http://127.0.0.1:8019/" : setting);
      }
    }

    /// <summary>An HTTP client whose requests go to the licensing server (path and query kept).</summary>
    public static HttpClient CreateHttpClient() => new HttpClient(new LocalRouteHandler(new HttpClientHandler { UseProxy = false }));

    /// <summary>Whether requests to the address go through a proxy: never here.</summary>
    public static bool RequestIsProxied(string url) => false;

    /// <summary>The address a request for the given one is sent to.</summary>
    public static Uri Route(Uri address)
    {
      var server = Server;
      var scheme = address.Scheme == "ws" || address.Scheme == "wss" ? (server.Scheme == "https" ? "wss" : "ws") : server.Scheme;
      return new UriBuilder(address) { Scheme = scheme, Host = server.Host, Port = server.Port }.Uri;
    }
  }
}
