/*
 * Sends licensing-service requests through a HardCodedProxyConnection built from this class's host
 * list of one service name and one address. Get and Post create a new connection for every call,
 * and ReturnValidation uses Post to send a key and a code.
 */
namespace ValidationClient
{
  using System.Collections.Generic;
  public static class ApiConnection
  {
    private static List<string> hostnames = new List<string>() { "service.licensing.example", "203.0.113.10" };

    public static (System.Net.HttpStatusCode statusCode, string content) Get(string path)
    {
      HardCodedProxyConnection connection = new HardCodedProxyConnection(hostnames);
      return connection.Get(path);
    }

    public static (System.Net.HttpStatusCode statusCode, string content) Post(string path, Dictionary<string, string> data)
    {
      HardCodedProxyConnection connection = new HardCodedProxyConnection(hostnames);
      return connection.Post(path, data);
    }

    public static bool ReturnValidation(string licenseKey, string validationCode)
    {
      try
      {
        if (string.IsNullOrWhiteSpace(licenseKey))
          return true;
        if (string.IsNullOrWhiteSpace(validationCode))
          return true;
        Dictionary<string, string> dictionary = new Dictionary<string, string>()
        {
          {
            "CDKey",
            licenseKey
          },
          {
            "ValidationCode",
            validationCode
          }
        };
        // Sends CDKey and ValidationCode as the request data. The result is true only for HTTP 200
        // with non-null content, and any thrown exception falls through to false.
        var result = Post("/license/invalidate", dictionary);
        if (result.content != null && result.statusCode == System.Net.HttpStatusCode.OK)
          return true;
      }
      catch
      {
      }
      return false;
    }
  }
}
