namespace ValidationClient.UI.Models
{
  /// <summary>How the wizard ended; Undefined until a step sets a result.</summary>
  public enum LicenseUiModelResult
  {
    Undefined,
    ValidateManually,
    ValidateSucceeded,
    Standalone,
    StandaloneRemoveValidation,
    CloudZoo,
    ZooManualDetect,
    RemoveAndLogout,
    AbortManualKeyChange,
  }
}
