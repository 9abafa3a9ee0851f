/*
 * Names the outcomes license discovery can answer with. The explicit values run from 0 to 16
 * without gaps, so each number maps to exactly one member.
 */
namespace ValidationClient
{
  /// <summary>The Status codes license discovery answers with.</summary>
  public enum LicenseDiscoveryStatusCodes
  {
    /// <summary>
    /// Zero is also the default of an unset value of this type, which therefore reads as no valid
    /// licence found.
    /// </summary>
    InvalidOrNoLicenseFound = 0,
    AssignLicense = 1,
    AlreadyAssigned = 2,
    AlreadyAssignedOfferCloudZoo = 3,
    UpgradeToFloating = 4,
    UpgradeLicenseFloatingOffer = 5,
    UpgradeLicenseFloatingOfferZoo = 6,
    UpgradeLicenseFloatingOfferCloud = 7,
    RequestPreviousLicense = 8,
    RequestPreviousLicense2 = 9,
    RequestPreviousLicenseCodeOneTimeTry = 10,
    ChangeSerialWithEmail = 11,
    EmailAddressMismatch = 12,
    ConnectToServer = 13,
    VerifyLicenseInfo = 14,
    ErrorZooPermissionDenied = 15,
    AuthenticationFailed = 16,
  }
}
