using System;

namespace TelteRa.CloudZoo
{
  /// <summary>The Cloud Zoo server could not be reached.</summary>
  public class TelteRaCloudZooServerNotReachableException : Exception
  {
    public TelteRaCloudZooServerNotReachableException(Exception innerException) : base("The Cloud Zoo server could not be reached.", innerException) { }
  }
}
