using System;

namespace ValidationClient.UI.Models
{
  /// <summary>A licence as the wizard shows and edits it: header, key data, where it lives.</summary>
  public class LicenseModel
  {
    /// <summary>Days a licence may go without validation before its grace period ends.</summary>
    public const int ValidationGracePeriodDays = 15;

    public LicenseHeader Header { get; set; } = new LicenseHeader();
    public LicenseDataModel Data { get; set; } = new LicenseDataModel();

    /// <summary>The computer, Zoo server or cloud holding the licence.</summary>
    public string Owner { get; set; } = string.Empty;
    public string SerialNo { get; set; } = string.Empty;
    public string Product { get; set; } = string.Empty;
    public LicenseType LicenseType { get; set; }

    /// <summary>When the licence was last validated; null when never.</summary>
    public DateTime? DateValidated { get; set; }

    public bool IsStandalone() => LicenseType == LicenseType.Standalone;
    public bool IsCloudZoo() => LicenseType == LicenseType.CloudZoo;
    public bool IsNetwork() => LicenseType == LicenseType.Network || IsNetworkCheckedOut() || IsNetworkLoanedOut();
    public bool IsNetworkCheckedOut() => LicenseType == LicenseType.NetworkCheckedOut;
    public bool IsNetworkLoanedOut() => LicenseType == LicenseType.NetworkLoanedOut;

    /// <summary>A licence with a key that has not expired.</summary>
    public bool IsValid() => !string.IsNullOrEmpty(Data.ProductLicense) && !Data.IsLicenseExpired();

    /// <summary>Whether the validation grace period has ended at the given time (never validated: counted from DateAdded).</summary>
    public bool IsLicenseValidationGracePeriodExpired(DateTime now)
    {
      var since = DateValidated ?? Data.DateAdded;
      if (since == DateTime.MinValue) return false;
      return now - since > TimeSpan.FromDays(ValidationGracePeriodDays);
    }
  }
}
