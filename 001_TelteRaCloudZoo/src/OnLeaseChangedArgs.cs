using TelteRa.RhinoAccounts;
using System;

namespace TelteRa.CloudZoo
{
  /// <summary>
  /// Arguments used by delegate which gets called when a new lease is
  /// issued, or the contents of the existing lease change.
  /// </summary>
  public class OnLeaseChangedArgs : EventArgs
  {
    /// <param name="leaseToken">The lease which was changed.</param>
    /// <param name="oauth2Token">The OAuth2 token associated with this change.</param>
    /// <param name="openIdToken">The OpenID token associated with this change.</param>
    public OnLeaseChangedArgs(LeaseToken leaseToken, OAuth2Token oauth2Token, OpenIDConnectToken openIdToken)
    {
      // Values are stored as given, with no null checks. Setters are private, so every handler
      // sees the same lease and tokens and none can replace them.
      LeaseToken = leaseToken;
      OAuth2Token = oauth2Token;
      OpenIDToken = openIdToken;
    }

    /// <summary>The lease which was changed.</summary>
    public LeaseToken LeaseToken { get; private set; }

    /// <summary>The OAuth2 token associated with this change.</summary>
    public OAuth2Token OAuth2Token { get; private set; }

    /// <summary>The OpenID token associated with this change.</summary>
    public OpenIDConnectToken OpenIDToken { get; private set; }
  }
}
