/*
 * Runs the CloudZoo manager against the licensing server of the shared "Licensing server"
 * collection fixture, whose Server.Requests lists each request as "METHOD path". One test asks for
 * a lease from an empty store and expects the server's refusal. The other plants an unsigned lease
 * in a store by hand and expects the manager to drop it on load and still ask the server. Each
 * test uses a new store file.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using TelteRa.CloudZoo;
using TelteRa.RhinoAccounts;
using Xunit;

namespace Tests
{
  [Collection("Licensing server")]
  public class CloudZooTests
  {
    readonly LicensingServerFixture _fixture;
    static readonly Guid Product = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");

    public CloudZooTests(LicensingServerFixture fixture) { _fixture = fixture; }

    static string NewStore() => Path.Combine(Path.GetTempPath(), "cloudzoo-tests", Guid.NewGuid().ToString("N"), "zoo.json");

    /// <summary>
    /// Base64url without padding, the form token parts use: for example "{}" encodes to "e30=" and
    /// comes out as "e30".
    /// </summary>
    static string Base64Url(string json) => Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    // A lease (issued a minute ago, ten hours long, with no signature) and a sign-in, written into
    // the store by hand.
    static string StoreWithLease()
    {
      var path = NewStore();
      Directory.CreateDirectory(Path.GetDirectoryName(path));
      // Issued a minute back and ending ten hours later, so the token is inside its time window
      // and only the missing signature can make it fail.
      var iat = DateTimeOffset.UtcNow.AddMinutes(-1);
      var claims = new JObject { ["productId"] = Product.ToString(), ["iat"] = iat.ToUnixTimeSeconds(), ["exp"] = iat.AddHours(10).ToUnixTimeSeconds() };
      var lease = new JObject { ["RawToken"] = Base64Url("{\"alg\":\"none\"}") + "." + Base64Url(claims.ToString()) + ".", ["Version"] = (int)CloudZooVersion.v1, ["State"] = (int)LeaseToken.LeaseState.Active };
      var data = new JObject
      {
        ["Oauth2Token"] = JObject.FromObject(new OAuth2Token("signed-in", DateTime.UtcNow.AddHours(1))),
        ["OpenIdToken"] = JObject.FromObject(new OpenIDConnectToken("user", "User", new[] { "user@localhost" }, null)),
        ["LeaseTokens"] = new JObject { [Product.ToString()] = lease },
      };
      File.WriteAllText(path, new JObject { ["Version"] = Guid.NewGuid().ToString(), ["Data"] = data }.ToString());
      return path;
    }

    [Fact]
    public async Task LeaseRequestIsRefusedByTheServer()
    {
      using (var manager = new CloudZooManager(NewStore(), CloudZooVersion.v1, false, false, new Guid[0], null, false))
      {
        var refusal = await Assert.ThrowsAsync<TelteRaCloudZooServerException>(() =>
          manager.GetLeaseAsync(CancellationToken.None, null, ct => Task.FromResult(true), (ct, update) => Task.FromResult<string>(null), Product));
        Assert.Equal(nameof(TelteRaCloudZooServerException.Errors.ErrorUserLeaseNoLicenses), refusal.Data["Error"]);
        Assert.Contains("POST /v1/lease", _fixture.Server.Requests);
        Assert.Empty(manager.LeaseTokens);
      }
    }

    [Fact]
    public async Task HandWrittenLeaseIsRefusedAndTheRequestGoesToTheServer()
    {
      // A lease written into the store by hand: it names the product and has not expired, but no
      // signature of the licensing service verifies it.
      var asked = _fixture.Server.Requests.Count(r => r == "POST /v1/lease");
      using (var manager = new CloudZooManager(StoreWithLease(), CloudZooVersion.v1, false, false, new[] { Product }, null, false))
      {
        // The lease is already gone at load, before any request, although the manager is given the
        // product the lease names.
        Assert.Empty(manager.LeaseTokens);
        var refusal = await Assert.ThrowsAsync<TelteRaCloudZooServerException>(() =>
          manager.GetLeaseAsync(CancellationToken.None, null, ct => Task.FromResult(true), (ct, update) => Task.FromResult<string>(null), Product));
        Assert.Equal(nameof(TelteRaCloudZooServerException.Errors.ErrorUserLeaseNoLicenses), refusal.Data["Error"]);
        Assert.Equal(asked + 1, _fixture.Server.Requests.Count(r => r == "POST /v1/lease"));
        Assert.Empty(manager.LeaseTokens);
      }
    }
  }
}
