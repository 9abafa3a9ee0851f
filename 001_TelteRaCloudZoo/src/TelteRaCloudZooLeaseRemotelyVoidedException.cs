using System;

namespace TelteRa.CloudZoo
{
  /// <summary>The server voided the lease; the message is the server's.</summary>
  public class TelteRaCloudZooLeaseRemotelyVoidedException : Exception
  {
    public TelteRaCloudZooLeaseRemotelyVoidedException(string message) : base(message ?? "The lease was voided by the server.") { }
  }
}
