using System;
using System.Linq;
using Rhino.PlugIns;
using ValidationClient;
using ValidationClient.UI.Models;
using Xunit;

namespace Tests
{
  [Collection("Licensing server")]
  public class ValidationClientTests
  {
    readonly LicensingServerFixture _fixture;

    public ValidationClientTests(LicensingServerFixture fixture) { _fixture = fixture; }

    [Fact]
    public void DiscoveryIsRefusedByTheServer()
    {
      var model = new LicenseUiModel(new ZooClientParameters());
      model.Registration.EmailAddress = model.Registration.ConfirmEmailAddress = "user@localhost";
      var user = LicenseDiscovery.GetUserParameters(model, out var failure);
      Assert.NotNull(user);
      Assert.Equal(NetworkFault.None, failure.Fault);
      var status = LicenseDiscovery.CreateLicenseDiscovery(user, false, out failure);
      Assert.NotNull(status);
      Assert.False(status.Success);
      Assert.Contains(_fixture.Server.Requests, r => r.StartsWith("GET /license/discover?Email=user%40localhost"));
      Assert.False(ApiConnection.ReturnValidation("KEY", "CODE"));
      Assert.Contains("POST /license/invalidate", _fixture.Server.Requests);
    }

    [Fact]
    public void EmptyOrMalformedKeyIsRejected()
    {
      var parameters = new ZooClientParameters();
      Assert.Equal(ValidateResult.None, parameters.VerifyLicenseKey("  ", null, DateTime.MinValue, false, out _));
      Assert.Equal(ValidateResult.Invalid, parameters.VerifyLicenseKey("not a key", null, DateTime.MinValue, false, out var data));
      Assert.Null(data);
    }
  }
}
