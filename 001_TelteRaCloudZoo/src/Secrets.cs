using System;

namespace TelteRa.CloudZoo
{
  /// <summary>
  /// Where the Cloud Zoo server is, and the key of the shared store. The server is the licensing
  /// server of the network layer's setting (LICENSING_SERVER_URL); useLocalhost and
  /// useNewCloudZooUrl choose nothing else here.
  /// </summary>
  internal static class Secrets
  {
    static string Server(bool webSocket)
    {
      var server = TelteRa.Network.Proxy.Server;
      var scheme = webSocket ? (server.Scheme == "https" ? "wss" : "ws") : server.Scheme;
      return new UriBuilder(server) { Scheme = scheme }.Uri.ToString().TrimEnd('/');
    }

    public static string GetCloudZooLeaseEndpoint(bool useLocalhost, bool useNewCloudZooUrl, CloudZooVersion version)
    {
      return Server(false) + "/" + version + "/lease";
    }

    public static string GetCloudZooWebSocketEndpoint(bool useLocalhost, bool useNewCloudZooUrl, CloudZooVersion version)
    {
      return Server(true) + "/" + version + "/websocket";
    }

    /// <summary>The shared store's key: this user's on this machine.</summary>
    public static string IPCDatabasePublicKey => Environment.MachineName + "/" + Environment.UserName;
  }
}
