using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Provides the package zip extraction result data.
  /// </summary>
  public class PackageExtractZipResult : ResultValue<IEnumerable<string>>
  {
    /// <summary>
    /// Initialize the <see cref="PackageExtractZipResult" /> on successful extraction.
    /// </summary>
    /// <param name="entries">A list of the extracted package entries.</param>
    public PackageExtractZipResult(string[] entries) : base(entries, true, string.Empty) { }

    /// <summary>
    /// Initialize the <see cref="PackageExtractZipResult" /> on failed extraction.
    /// </summary>
    /// <param name="message">Error message indicating the failure.</param>
    /// <param name="exception">Exception information on the error if any.</param>
    public PackageExtractZipResult(string message, Exception exception) : base(Array.Empty<string>(), false, message, exception) { }

    /// <summary>
    /// Wrap a <see cref="PackageExtractResult" /> in a <see cref="PackageExtractZipResult" />.
    /// </summary>
    /// <param name="result">Result of extracting a package to a folder.</param>
    public PackageExtractZipResult(PackageExtractResult result) : base(Array.Empty<string>(), result) { }
  }
}
