using TelteRa.Network;
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using ValidationClient.UI;

namespace ValidationClient
{
  /// <summary>
  /// The result of a single endpoint reachability probe.
  /// </summary>
  internal class EndpointProbe
  {
    public string Label { get; set; }
    public string Url { get; set; }
    public bool Reachable { get; set; }
    public string Detail { get; set; }
  }

  /// <summary>
  /// The aggregated result of probing the internet and the licensing endpoints.
  /// </summary>
  internal class NetworkDiagnosticsResult
  {
    /// <summary>
    /// True when a proxy is configured for the Rhino Licensing endpoints.
    /// </summary>
    public bool ProxyDetected { get; set; }

    /// <summary>
    /// True when service.licensing.example answered, by name or by address.
    /// </summary>
    public bool ApiReachable { get; set; }

    /// <summary>
    /// True when identity.licensing.example answered.
    /// </summary>
    public bool AccountsReachable { get; set; }

    /// <summary>
    /// True when seats.licensing.example answered.
    /// </summary>
    public bool CloudZooReachable { get; set; }

    /// <summary>
    /// True when any general internet site answered.
    /// </summary>
    public bool InternetReachable { get; set; }

    /// <summary>
    /// True only when every licensing endpoint used by discovery answered.
    /// </summary>
    public bool DiscoveryEndpointsReachable => ApiReachable && AccountsReachable;

    /// <summary>
    /// True when every endpoint the client depends on answered.
    /// </summary>
    public bool AllReachable => DiscoveryEndpointsReachable && CloudZooReachable;

    public System.Collections.Generic.List<EndpointProbe> Probes { get; } = new System.Collections.Generic.List<EndpointProbe>();
  }

  internal static class NetworkDiagnostics
  {
    public const string ApiHost = "service.licensing.example";
    public const string ApiUrl = "https://service.licensing.example";
    public const string AccountsUrl = "https://identity.licensing.example";
    public const string CloudZooUrl = "https://seats.licensing.example";

    private const string ApiPingUrl = "https://service.licensing.example/ping";
    private const string ApiPingByAddressUrl = "https://203.0.113.10/ping";

    /// <summary>
    /// Runs all six probes at once, so the total wait is about one client timeout, not six.
    /// </summary>
    public static async Task<NetworkDiagnosticsResult> RunAsync()
    {
      var result = new NetworkDiagnosticsResult { ProxyDetected = Proxy.RequestIsProxied(ApiUrl) };

      using (var client = Proxy.CreateHttpClient())
      {
        // A proxied route gets 45 seconds instead of 10, because a proxy may be slower.
        client.Timeout = TimeSpan.FromSeconds(result.ProxyDetected ? 45 : 10);

        var api = Probe(client, ApiUrl, ApiPingUrl);
        // Goes to the fixed address with the API host name in the Host header, so the API counts
        // as reachable even when name lookup fails.
        var api_by_address = Probe(client, ApiUrl, ApiPingByAddressUrl, ApiHost);
        var accounts = Probe(client, AccountsUrl, AccountsUrl);
        var cloud_zoo = Probe(client, CloudZooUrl, CloudZooUrl);
        // Either general site answering counts as internet access; two are tried in case one is
        // blocked in a region.
        var google = Probe(client, "google.com", "http://www.google.com");
        var baidu = Probe(client, "baidu.com", "http://www.baidu.com");

        await Task.WhenAll(api, api_by_address, accounts, cloud_zoo, google, baidu).ConfigureAwait(false);

        result.ApiReachable = api.Result.Reachable || api_by_address.Result.Reachable;
        result.AccountsReachable = accounts.Result.Reachable;
        result.CloudZooReachable = cloud_zoo.Result.Reachable;
        result.InternetReachable = google.Result.Reachable || baidu.Result.Reachable;

        // Only one API row is shown: the by-name probe when it worked, otherwise the by-address
        // one, labelled with the API URL either way.
        var api_probe = api.Result.Reachable ? api.Result : api_by_address.Result;
        api_probe.Label = ApiUrl;

        result.Probes.Add(api_probe);
        result.Probes.Add(accounts.Result);
        result.Probes.Add(cloud_zoo.Result);
      }

      return result;
    }

    /// <summary>
    /// Never throws; an exception is recorded in Detail and Reachable is false. Only a 200 counts,
    /// so a redirect or 405 reply to HEAD reads as unreachable.
    /// </summary>
    private static async Task<EndpointProbe> Probe(HttpClient client, string label, string url, string hostHeader = null)
    {
      var probe = new EndpointProbe { Label = label, Url = url, Detail = string.Empty };

      try
      {
        using (var request = new HttpRequestMessage(HttpMethod.Head, url))
        {
          if (!string.IsNullOrEmpty(hostHeader))
            request.Headers.Add("Host", hostHeader);

          using (var response = await client.SendAsync(request).ConfigureAwait(false))
          {
            probe.Reachable = response.StatusCode == HttpStatusCode.OK;
            if (!probe.Reachable)
            {
              probe.Detail = string.Format(Rhino.UI.Localization.LocalizeString("answered with {0}", 614), (int)response.StatusCode);
              Util.Log("Probe {0} returned {1}", url, response.StatusCode);
            }
          }
        }
      }
      catch (System.Exception e)
      {
        var failure = NetworkFailure.FromException(e);
        probe.Reachable = false;
        probe.Detail = failure.Message;
        Util.Log("Probe {0} failed\n{1}", url, failure.Details);
      }

      return probe;
    }
  }
}
