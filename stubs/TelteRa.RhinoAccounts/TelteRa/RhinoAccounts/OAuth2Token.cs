// Stand-in for the accounts manager's OAuth2 access token: the raw token and when it expires.
using System;

namespace TelteRa.RhinoAccounts
{
  public class OAuth2Token
  {
    public OAuth2Token(string rawToken, DateTime expires)
    {
      RawToken = rawToken;
      Expires = expires;
    }

    public string RawToken { get; }

    public DateTime Expires { get; }

    public bool IsExpired => DateTime.UtcNow >= Expires;

    public override bool Equals(object obj) => obj is OAuth2Token other && other.RawToken == RawToken && other.Expires == Expires;

    public override int GetHashCode() => RawToken?.GetHashCode() ?? 0;
  }
}
