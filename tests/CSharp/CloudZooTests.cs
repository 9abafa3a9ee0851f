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

    static string Base64Url(string json) => Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    // A lease the server issued earlier (issued `age` ago, ten hours long) and a sign-in, as a
    // previous run left them in the store.
    static string StoreWithLease(TimeSpan age, DateTime signInExpires)
    {
      var path = NewStore();
      Directory.CreateDirectory(Path.GetDirectoryName(path));
      var iat = DateTimeOffset.UtcNow - age;
      var claims = new JObject { ["productId"] = Product.ToString(), ["iat"] = iat.ToUnixTimeSeconds(), ["exp"] = iat.AddHours(10).ToUnixTimeSeconds() };
      var lease = new JObject { ["RawToken"] = Base64Url("{\"alg\":\"none\"}") + "." + Base64Url(claims.ToString()) + ".", ["Version"] = (int)CloudZooVersion.v1, ["State"] = (int)LeaseToken.LeaseState.Active };
      var data = new JObject
      {
        ["Oauth2Token"] = JObject.FromObject(new OAuth2Token("signed-in", signInExpires)),
        ["OpenIdToken"] = JObject.FromObject(new OpenIDConnectToken("user", "User", new[] { "user@localhost" }, null)),
        ["LeaseTokens"] = new JObject { [Product.ToString()] = lease },
      };
      File.WriteAllText(path, new JObject { ["Version"] = Guid.NewGuid().ToString(), ["Data"] = data }.ToString());
      return path;
    }

    static T WaitFor<T>(TaskCompletionSource<T> source) where T : class
    {
      Assert.True(source.Task.Wait(TimeSpan.FromSeconds(40)), "the event was not raised");
      return source.Task.Result;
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
    public void RemoteVoidRaisesLeaseRemotelyVoided()
    {
      // Managers of earlier tests may still be connected: wait for this one's connection.
      var connected = _fixture.Server.ConnectedClients;
      using (var manager = new CloudZooManager(StoreWithLease(TimeSpan.FromMinutes(1), DateTime.UtcNow.AddHours(1)), CloudZooVersion.v1, false, false, new[] { Product }, null, false))
      {
        var voided = new TaskCompletionSource<OnLeaseRemotelyVoidedArgs>();
        manager.OnLeaseRemotelyVoided += (s, e) => voided.TrySetResult(e);
        var deadline = DateTime.UtcNow.AddSeconds(40);
        while (_fixture.Server.ConnectedClients <= connected && DateTime.UtcNow < deadline) Thread.Sleep(100);
        _fixture.Server.VoidLeases(autoRenegotiate: true);
        var args = WaitFor(voided);
        Assert.Equal(Product, args.LeaseToken.ProductId);
        Assert.Equal(LeaseToken.LeaseState.RemotelyVoided, args.LeaseToken.State);
        Assert.Contains(LicensingServer.RefusingServer.RefusalMessage, args.ExceptionInfo.Message);
      }
    }

    [Fact]
    public void RenewalWithoutSignInRaisesLeaseUpdateFailed()
    {
      // The lease is due for renewal (issued two hours ago) but the sign-in has expired.
      using (var manager = new CloudZooManager(StoreWithLease(TimeSpan.FromHours(2), DateTime.UtcNow.AddHours(-1)), CloudZooVersion.v1, false, false, new[] { Product }, null, false))
      {
        var failed = new TaskCompletionSource<OnLeaseUpdateFailedArgs>();
        manager.OnLeaseUpdateFailed += (s, e) => failed.TrySetResult(e);
        var args = WaitFor(failed);
        Assert.Equal(LeaseToken.LeaseState.Active, args.LeaseToken.State);
        Assert.Equal(typeof(TelteRaCloudZooMissingAuthTokenException), args.LeaseToken.LastUpdateExceptionInfo.Type);
      }
    }
  }
}
