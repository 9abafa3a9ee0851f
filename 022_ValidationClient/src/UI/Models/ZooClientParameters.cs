using System;
using Rhino.PlugIns;

namespace ValidationClient.UI.Models
{
  /// <summary>
  /// What the licensed product tells the wizard: its ids, title, key mask, capabilities, and the
  /// product's own key checks. The checks are the product's: with none given, every key is refused.
  /// </summary>
  public class ZooClientParameters
  {
    public Guid ProductGuid { get; set; }
    public Guid LicenseGuid { get; set; }
    public string ProductTitle { get; set; } = string.Empty;
    public string LicenseEntryTextMask { get; set; } = string.Empty;
    public LicenseCapabilities Capabilities { get; set; }

    /// <summary>The product's key check.</summary>
    public ValidateProductKeyDelegate ValidateProductKey { get; set; }

    /// <summary>The product's check of an upgrade's previous-version key: null when the key qualifies, else the reason.</summary>
    public Func<string, string, string> ValidatePreviousVersionKey { get; set; }

    /// <summary>
    /// Checks a key: the product's check decides (Invalid when there is none), and a key whose
    /// validation grace period has ended is Invalid without a validation code.
    /// </summary>
    public ValidateResult VerifyLicenseKey(string licenseKey, string validationCode, DateTime validationCodeDateTime, bool gracePeriodExpired, out LicenseData licenseData)
    {
      licenseData = null;
      if (ValidateProductKey == null) return ValidateResult.Invalid;
      var result = ValidateProductKey(licenseKey ?? string.Empty, out licenseData);
      if (result == ValidateResult.Success && gracePeriodExpired && string.IsNullOrEmpty(validationCode)) return ValidateResult.Invalid;
      return result;
    }

    public bool VerifyPreviousVersionLicense(string licenseKey, string previousVersionKey, out string error)
    {
      error = null;
      if (string.IsNullOrWhiteSpace(previousVersionKey))
      {
        error = Rhino.UI.Localization.LocalizeString("Please enter the license key of the previous version.", 603);
        return false;
      }
      if (ValidatePreviousVersionKey == null)
      {
        error = Rhino.UI.Localization.LocalizeString("This license key is not valid.", 604);
        return false;
      }
      error = ValidatePreviousVersionKey(licenseKey, previousVersionKey);
      return error == null;
    }
  }
}
