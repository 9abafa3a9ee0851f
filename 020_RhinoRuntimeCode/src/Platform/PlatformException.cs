using System;

namespace Rhino.Runtime.Code.Platform {
  /// <summary>
  /// Platform Exception for issues uncovered while running code in system host
  /// </summary>
  public class PlatformException : Exception {
    /// <summary>
    /// Raised for problems found while running code inside a host.
    /// </summary>
    public PlatformException() { }
    public PlatformException(string message) : base(message) { }
    public PlatformException(string message, Exception inner) : base(message, inner) { }
  }
}
