using System;

namespace ValidationClient.UI.Models
{
  /// <summary>The licence key and who it is registered to.</summary>
  public class LicenseDataModel
  {
    public string ProductLicense { get; set; } = string.Empty;
    public string PreviousVersionLicense { get; set; } = string.Empty;
    public string RegisteredEmail { get; set; } = string.Empty;
    public string RegisteredOwner { get; set; } = string.Empty;
    public string RegisteredOrganization { get; set; } = string.Empty;
    public DateTime DateAdded { get; set; }

    /// <summary>When the licence stops working; null for a licence that does not expire.</summary>
    public DateTime? DateToExpire { get; set; }

    public bool IsLicenseExpired() => DateToExpire.HasValue && DateToExpire.Value <= DateTime.Now;
  }
}
