using System;
using System.Linq;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// A type of result that communicates environment package / dependency installation.
  /// </summary>
  public partial class PackageResult : Result
  {
    /// <summary>
    /// Whether the installation was skipped, for example if the dependency is already installed or not supported and can't be installed.
    /// </summary>
    public bool Skipped { get; }

    /// <summary>
    /// Create a success result with a message.
    /// </summary>
    public static PackageResult Succeed(string message) { return new PackageResult(true, message); }

    /// <summary>
    /// Create a success result from an existing result.
    /// </summary>
    public static PackageResult SucceedWith(Result result) { return new PackageResult(true, result.Message, result.Exception); }

    /// <summary>
    /// Create a failed result with a message and an optional exception.
    /// </summary>
    public static PackageResult Fail(string message, Exception exception = null) { return new PackageResult(false, message, exception); }

    /// <summary>
    /// Create a failed result from an existing result.
    /// </summary>
    public static PackageResult FailWith(Result result) { return new PackageResult(false, result.Message, result.Exception); }

    /// <summary>
    /// Create a result that communicates the action was skipped with some skipped message.
    /// </summary>
    public static PackageResult Skip(string message) { return new PackageResult(false, message, null, true); }
  }
}
