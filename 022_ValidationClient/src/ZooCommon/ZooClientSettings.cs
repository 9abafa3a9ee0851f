using System;
using System.Net;
using ValidationClient.UI;

namespace ZooCommon
{
  /// <summary>The Zoo client's settings: the Zoo server to use, this computer's name, the licence web page.</summary>
  public static class ZooClientSettings
  {
    public static string LocalHostName() => Dns.GetHostName();

    /// <summary>The Zoo server the client used last, or this computer.</summary>
    public static string DefaultHostName() => string.IsNullOrEmpty(Settings.GetSetting("ZooServerName")) ? LocalHostName() : Settings.GetSetting("ZooServerName");

    /// <summary>The host's name as the name service knows it, or the text as typed when it cannot be looked up.</summary>
    public static string LookupHostName(string hostName)
    {
      try { return Dns.GetHostEntry(hostName.Trim()).HostName; }
      catch (Exception) { return hostName.Trim(); }
    }

    public static void SetZooServerName(string hostName) => Settings.SaveSetting("ZooServerName", hostName ?? string.Empty);

    public static void WriteZooServerKey(string hostName) => Settings.SaveSetting("ZooServerKey", hostName ?? string.Empty);

    public static void RemoveZooServerKey() => Settings.DeleteSetting("ZooServerKey");

    /// <summary>The web page where licences are bought; the product id is added at its end.</summary>
    public static string LicenseUrl() => TelteRa.Network.Proxy.Server + "licenses/buy?productId=";
  }
}
