// 001, the lease client: asks the licensing server for a lease of a product.
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using TelteRa.CloudZoo;

namespace Examples
{
  static class LeaseExample
  {
    public static void Run()
    {
      // The licensing server stand-in on this machine, which the client's network layer is pointed at.
      using (var server = new LicensingServer.RefusingServer().Start())
      {
        Environment.SetEnvironmentVariable(TelteRa.Network.Proxy.ServerSetting, server.Url);
        var store = Path.Combine(Path.GetTempPath(), "examples-lease-" + Guid.NewGuid().ToString("N"), "zoo.json");
        var product = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
        using (var manager = new CloudZooManager(store, CloudZooVersion.v1, false, false, new Guid[0], null, false))
        {
          try
          {
            var lease = manager.GetLeaseAsync(CancellationToken.None, null, ct => Task.FromResult(true), (ct, update) => Task.FromResult<string>(null), product).GetAwaiter().GetResult();
            Console.WriteLine($"Lease of {lease.Item1.ProductId}, valid: {lease.Item1.IsValid}");
          }
          catch (TelteRaCloudZooServerException refusal)
          {
            Console.WriteLine($"Lease of {product} refused: {refusal.Data["Error"]}: {refusal.Message}");
          }
        }
      }
    }
  }
}
