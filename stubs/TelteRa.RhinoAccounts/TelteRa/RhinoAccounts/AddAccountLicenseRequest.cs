// Stand-in for the entitlements service's request that adds a licence to the signed-in account:
// it goes to the licensing server (through the network layer), and a refusal is thrown.
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.RhinoAccounts
{
  public class AddAccountLicenseRequest
  {
    readonly Uri m_address;
    readonly OAuth2Token m_token;

    internal AddAccountLicenseRequest(Uri address, OAuth2Token token)
    {
      m_address = address;
      m_token = token;
    }

    /// <summary>Sends the request; answers the text to show the user and the address used.</summary>
    public async Task<Tuple<string, string>> getClientUserInformationAsync(CancellationToken cancellationToken)
    {
      if (m_address == null) throw new InvalidOperationException("No licence to add.");
      using (var client = TelteRa.Network.Proxy.CreateHttpClient())
      using (var request = new HttpRequestMessage(HttpMethod.Post, m_address))
      {
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", m_token.RawToken);
        using (var response = await client.SendAsync(request, cancellationToken).ConfigureAwait(false))
        {
          var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
          if (!response.IsSuccessStatusCode)
            throw new HttpRequestException(string.Format("The licence was not added ({0}): {1}", (int)response.StatusCode, content));
          return Tuple.Create(content, m_address.ToString());
        }
      }
    }
  }
}
