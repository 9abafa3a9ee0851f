namespace ValidationClient.UI.Models
{
  /// <summary>Where a licence lives.</summary>
  public enum LicenseType
  {
    None,
    Standalone,
    Network,
    NetworkCheckedOut,
    NetworkLoanedOut,
    CloudZoo,
  }
}
