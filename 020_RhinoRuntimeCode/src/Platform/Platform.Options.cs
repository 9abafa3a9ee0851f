namespace Rhino.Runtime.Code.Platform {

  /// <summary>
  /// Defines various settable options that we might need for the host.
  /// </summary>
  public class PlatformOptions : IPlatformOptions {
    /// <summary>
    /// Gets or sets a value indicating whether this instance can access internet.
    /// </summary>
    public bool CanAccessInternet { get; set; } = true;
  }
}
