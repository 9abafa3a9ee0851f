/*
 * Sends accounts-service requests through a HardCodedProxyConnection built from one service name
 * and four addresses, creating a new connection for each Get or Post.
 */
using System.Collections.Generic;

namespace ValidationClient
{
  public static class RhinoAccountsConnection
  {
    static List<string> hostnames = new List<string>()
    {
      "identity.licensing.example",
      "203.0.113.20",
      "203.0.113.21",
      "203.0.113.22",
      "203.0.113.23"
    };

    public static (System.Net.HttpStatusCode statusCode, string content) Get(string path)
    {
      var connection = new HardCodedProxyConnection(hostnames);
      return connection.Get(path);
    }

    public static (System.Net.HttpStatusCode statusCode, string content) Post(string path, Dictionary<string, string> data)
    {
      var connection = new HardCodedProxyConnection(hostnames);
      return connection.Post(path, data);
    }
  }
}
