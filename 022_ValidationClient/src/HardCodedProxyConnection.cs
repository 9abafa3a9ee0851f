using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;

namespace ValidationClient
{
  /// <summary>
  /// Reaches a service by trying its host names in order (through the network layer's proxy);
  /// the first host that answers gives the result, and when none answers the last failure is thrown.
  /// </summary>
  public class HardCodedProxyConnection
  {
    readonly List<string> m_hostnames;

    public HardCodedProxyConnection(List<string> hostnames)
    {
      m_hostnames = hostnames;
    }

    public (System.Net.HttpStatusCode statusCode, string content) Get(string path)
    {
      return Send(() => new HttpRequestMessage(HttpMethod.Get, path));
    }

    public (System.Net.HttpStatusCode statusCode, string content) Post(string path, Dictionary<string, string> data)
    {
      return Send(() => new HttpRequestMessage(HttpMethod.Post, path) { Content = new StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json") });
    }

    (System.Net.HttpStatusCode statusCode, string content) Send(Func<HttpRequestMessage> request)
    {
      Exception last = null;
      foreach (var host in m_hostnames)
      {
        try
        {
          using (var client = TelteRa.Network.Proxy.CreateHttpClient())
          {
            client.Timeout = TimeSpan.FromSeconds(30);
            var message = request();
            message.RequestUri = new Uri("https://" + host + message.RequestUri.OriginalString);
            using (var response = client.SendAsync(message).GetAwaiter().GetResult())
              return (response.StatusCode, response.Content.ReadAsStringAsync().GetAwaiter().GetResult());
          }
        }
        catch (Exception e)
        {
          last = e;
        }
      }
      throw last ?? new InvalidOperationException("No host to connect to.");
    }
  }
}
