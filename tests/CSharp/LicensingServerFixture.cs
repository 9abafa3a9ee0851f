// The local licensing server (it refuses everything) that the licensing tests point the clients at.
using System;
using Xunit;

namespace Tests
{
  public class LicensingServerFixture : IDisposable
  {
    public LicensingServerFixture()
    {
      Server = new LicensingServer.RefusingServer().Start();
      Environment.SetEnvironmentVariable(TelteRa.Network.Proxy.ServerSetting, Server.Url);
    }

    public LicensingServer.RefusingServer Server { get; }

    public void Dispose() => Server.Dispose();
  }

  [CollectionDefinition("Licensing server")]
  public class LicensingServerCollection : ICollectionFixture<LicensingServerFixture> { }
}
