// Stand-in for the accounts manager (a sign-in service): signing in signs in the local user of
// this machine, with no browser and no account server; the tokens live in this process until revoked.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.RhinoAccounts;

namespace TelteRa.RhinoAccounts
{
  public static class InternalRhinoAccountsManager
  {
    static readonly object s_lock = new object();
    static Tuple<OpenIDConnectToken, OAuth2Token> s_tokens;

    /// <summary>How long a sign-in lasts.</summary>
    public static TimeSpan TokenLifetime { get; set; } = TimeSpan.FromHours(12);

    public static async Task ExecuteProtectedCodeAsync(Func<SecretKey, Task> code)
    {
      await code(new SecretKey()).ConfigureAwait(false);
    }

    /// <summary>The tokens of the user signed in now, or null.</summary>
    public static Tuple<OpenIDConnectToken, OAuth2Token> TryGetAuthTokens(string clientId, string[] scopes, SecretKey secretKey)
    {
      lock (s_lock)
        return s_tokens != null && !s_tokens.Item2.IsExpired ? s_tokens : null;
    }

    public static Task<Tuple<OpenIDConnectToken, OAuth2Token>> GetAuthTokensAsync(string clientId, string clientSecret, string[] scopes, string prompt, string maxAge, bool showUi, IProgress<RhinoAccoountsProgressInfo> progress, SecretKey secretKey, CancellationToken cancelToken)
    {
      return GetAuthTokensAsync(clientId, clientSecret, scopes, prompt, maxAge, showUi, progress, null, false, null, secretKey, cancelToken);
    }

    /// <summary>Signs in the local user (the sign-in page of the service is not shown) and returns the new tokens.</summary>
    public static async Task<Tuple<OpenIDConnectToken, OAuth2Token>> GetAuthTokensAsync(string clientId, string clientSecret, string[] scopes, string prompt, string maxAge, bool showUi, IProgress<RhinoAccoountsProgressInfo> progress, Func<Uri, Tuple<OpenIDConnectToken, OAuth2Token>, CancellationToken, Task<Uri>> redirectUriFn, bool keepListening, string userEmail, SecretKey secretKey, CancellationToken cancelToken)
    {
      cancelToken.ThrowIfCancellationRequested();
      progress?.Report(new RhinoAccoountsProgressInfo(ProgressState.AwaitingUser));
      var user = Environment.UserName;
      var email = string.IsNullOrEmpty(userEmail) ? user + "@localhost" : userEmail;
      var openId = new OpenIDConnectToken(StableId(email).ToString(), user, new[] { email }, new Dictionary<string, string>());
      var oauth2 = new OAuth2Token(Guid.NewGuid().ToString("N"), DateTime.UtcNow + TokenLifetime);
      var tokens = Tuple.Create(openId, oauth2);
      if (redirectUriFn != null) await redirectUriFn(new Uri("http://localhost/"), tokens, cancelToken).ConfigureAwait(false);
      lock (s_lock) s_tokens = tokens;
      return tokens;
    }

    /// <summary>The user's token read again (the local user's groups do not change).</summary>
    public static Task<OpenIDConnectToken> UpdateOpenIDConnectTokenAsync(OpenIDConnectToken openIdToken, OAuth2Token oauth2Token, SecretKey secretKey, CancellationToken cancelToken)
    {
      cancelToken.ThrowIfCancellationRequested();
      if (oauth2Token == null || oauth2Token.IsExpired) throw new UnauthorizedAccessException("The sign-in has expired.");
      return Task.FromResult(new OpenIDConnectToken(openIdToken.Sub, openIdToken.Name, openIdToken.Emails, openIdToken.AllGroups));
    }

    public static Task RevokeAllAuthTokensAsync(SecretKey secretKey, CancellationToken cancelToken)
    {
      lock (s_lock) s_tokens = null;
      return Task.FromResult(0);
    }

    static Guid StableId(string text)
    {
      using (var md5 = MD5.Create())
        return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)));
    }
  }
}
