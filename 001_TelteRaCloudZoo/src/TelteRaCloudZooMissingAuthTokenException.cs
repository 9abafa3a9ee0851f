using System;

namespace TelteRa.CloudZoo
{
  /// <summary>No usable sign-in (OAuth2 or OpenID token) is stored.</summary>
  public class TelteRaCloudZooMissingAuthTokenException : Exception
  {
    public TelteRaCloudZooMissingAuthTokenException() : base("You are not logged in.") { }
  }
}
