// Stand-in for the proxy layer's HTTP handler: sends each request to the licensing server named by the setting.
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.Network
{
  class LocalRouteHandler : DelegatingHandler
  {
    public LocalRouteHandler(HttpMessageHandler inner) : base(inner) { }

    protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
      request.RequestUri = Proxy.Route(request.RequestUri);
      return base.SendAsync(request, cancellationToken);
    }
  }
}
