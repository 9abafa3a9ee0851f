namespace ValidationClient.UI.Models
{
  /// <summary>Whether the Zoo server was found by discovery or typed by the user.</summary>
  public enum ZooDetectionMethod
  {
    Autodetect,
    Manual,
  }
}
