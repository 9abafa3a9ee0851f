using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Text;

namespace TelteRa.CloudZoo
{
  /// <summary>
  /// A lease the Cloud Zoo server issued: the raw token it answered with (header.claims.signature,
  /// the claims being base64url JSON), the state this client keeps for it, and the last failure to
  /// renew it.
  /// </summary>
  public class LeaseToken
  {
    public enum LeaseState
    {
      Active,
      Inactive,
      PendingActive,
      PendingInactive,
      RemotelyVoided,
    }

    public LeaseToken(string rawToken, CloudZooVersion version, LeaseState state)
      : this(rawToken, version, state, null, null, null)
    {
    }

    [JsonConstructor]
    public LeaseToken(string rawToken, CloudZooVersion version, LeaseState state, Guid? lastUpdateFailureId, DateTime? lastUpdateFailureTime, ExceptionInfo lastUpdateExceptionInfo)
    {
      RawToken = rawToken;
      Version = version;
      State = state;
      LastUpdateFailureId = lastUpdateFailureId;
      LastUpdateFailureTime = lastUpdateFailureTime;
      LastUpdateExceptionInfo = lastUpdateExceptionInfo;
      _claims = ReadClaims(rawToken);
    }

    readonly JObject _claims;

    static JObject ReadClaims(string rawToken)
    {
      var parts = (rawToken ?? "").Split('.');
      if (parts.Length != 3) return null;
      try
      {
        var payload = parts[1].Replace('-', '+').Replace('_', '/');
        payload = payload.PadRight(payload.Length + (4 - payload.Length % 4) % 4, '=');
        return JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(payload)));
      }
      catch (Exception)
      {
        return null;
      }
    }

    DateTime? Time(string claim)
    {
      var seconds = _claims?.Value<long?>(claim);
      return seconds.HasValue ? DateTimeOffset.FromUnixTimeSeconds(seconds.Value).UtcDateTime : (DateTime?)null;
    }

    public string RawToken { get; }

    public CloudZooVersion Version { get; }

    public LeaseState State { get; }

    public Guid? LastUpdateFailureId { get; }

    public DateTime? LastUpdateFailureTime { get; }

    public ExceptionInfo LastUpdateExceptionInfo { get; }

    [JsonIgnore] public Guid ProductId => Guid.TryParse(_claims?.Value<string>("productId"), out var id) ? id : Guid.Empty;

    [JsonIgnore] public string GroupId => _claims?.Value<string>("groupId");

    [JsonIgnore] public string ProductTitle => _claims?.Value<string>("productTitle");

    [JsonIgnore] public string ProductVersion => _claims?.Value<string>("productVersion");

    [JsonIgnore] public string ProductType => _claims?.Value<string>("productType");

    /// <summary>When the lease was issued.</summary>
    [JsonIgnore] public DateTime? Iat => Time("iat");

    /// <summary>When the lease expires.</summary>
    [JsonIgnore] public DateTime? Exp => Time("exp");

    /// <summary>
    /// A lease is valid while its signature verifies, its token names its product and it has not
    /// expired.
    /// </summary>
    [JsonIgnore] public bool IsValid => SignatureVerifies && _claims != null && ProductId != Guid.Empty && Iat.HasValue && Exp.HasValue && Exp.Value > DateTime.UtcNow;

    /// <summary>
    /// The licensing service signs each lease (the token's third part) with its own key, and only
    /// that service's key verifies the signature. This program holds no such key, so no signature
    /// verifies: no lease, issued or read from the store, counts as valid here.
    /// </summary>
    static bool SignatureVerifies => false;

    /// <summary>
    /// Equal leases have the same token and version; with compareErrorMetadata the state and the
    /// last failure (id and time) must match too.
    /// </summary>
    public bool Equals(LeaseToken other, bool compareErrorMetadata)
    {
      if (other == null) return false;
      if (RawToken != other.RawToken || Version != other.Version) return false;
      return !compareErrorMetadata || (State == other.State && LastUpdateFailureId == other.LastUpdateFailureId && LastUpdateFailureTime == other.LastUpdateFailureTime);
    }

    public override bool Equals(object obj) => Equals(obj as LeaseToken, compareErrorMetadata: true);

    public override int GetHashCode() => (RawToken?.GetHashCode() ?? 0) ^ Version.GetHashCode();
  }
}
