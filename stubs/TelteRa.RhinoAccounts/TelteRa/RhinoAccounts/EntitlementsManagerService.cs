// Stand-in for the entitlements service (licences held in online accounts): it signs the user in
// through the accounts manager, then asks the licensing server to add the licence to the account.
// The licensing server stand-in refuses, so no licence is ever added.
using System;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.RhinoAccounts
{
  public class EntitlementsManagerService
  {
    public AppInfo AppInfo { get; set; }

    /// <summary>
    /// Signs the user in; redirectUriFn gives the address that adds the licence once signed in. The
    /// request returned sends it.
    /// </summary>
    public async Task<AddAccountLicenseRequest> LoginAndAddAccountLicense(Func<Uri, Tuple<OpenIDConnectToken, OAuth2Token>, CancellationToken, Task<Uri>> redirectUriFn, Action<Action> onBrowserDidntOpenAsync = null, CancellationToken cancellationToken = default(CancellationToken))
    {
      Uri add_license = null;
      var tokens = await InternalRhinoAccountsManager.GetAuthTokensAsync(AppInfo?.Name, null, new[] { "openid", "email" }, null, null, true, null,
        async (uri, signed_in, ct) => add_license = await redirectUriFn(uri, signed_in, ct).ConfigureAwait(false),
        false, null, new SecretKey(), cancellationToken).ConfigureAwait(false);
      return new AddAccountLicenseRequest(add_license, tokens.Item2);
    }
  }
}
