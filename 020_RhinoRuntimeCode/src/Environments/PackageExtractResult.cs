using System;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Result of extracting a package to a folder.
  /// </summary>
  public class PackageExtractResult : ResultValue<string>
  {
    /// <summary>
    /// Initialize the <see cref="PackageExtractResult" /> on successful extract.
    /// </summary>
    /// <param name="location">Folder where the package is extracted to.</param>
    public PackageExtractResult(string location) : base(location, true, string.Empty) { }

    /// <summary>
    /// Initialize the <see cref="PackageExtractResult" /> on failed extract.
    /// </summary>
    /// <param name="message">Error message indicating the failure.</param>
    /// <param name="exception">Exception information on the error if any.</param>
    public PackageExtractResult(string message, Exception exception) : base(default, false, message, exception) { }
  }
}
