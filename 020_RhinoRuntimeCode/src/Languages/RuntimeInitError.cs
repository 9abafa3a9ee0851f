using System;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a diagnostic error that was raised during runtime initialization.
  /// </summary>
  /// <seealso cref="Diagnostic" />
  public class RuntimeInitError : Diagnostic
  {
    private readonly Exception _exception;
    /// <summary>
    /// This flag is kept apart from _exception so TryGetException can tell whether the
    /// exception-taking constructor was used.
    /// </summary>
    private readonly bool _hasException;

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeInitError" /> class.
    /// </summary>
    /// <param name="id">The identifier.</param>
    /// <param name="languageIdentity">The language identity.</param>
    public RuntimeInitError(string id, LanguageIdentity languageIdentity)
      : base(id, DiagnosticSeverity.Error, $"Runtime failed to initialize ({languageIdentity})")
    {
      // This check runs only after the base constructor has already formatted the message.
      if (languageIdentity is null)
        throw new ArgumentNullException(nameof(languageIdentity));
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeInitError" /> class.
    /// </summary>
    /// <param name="id">The identifier.</param>
    /// <param name="languageIdentity">The language identity.</param>
    /// <param name="exception">The exception.</param>
    public RuntimeInitError(string id, LanguageIdentity languageIdentity, Exception exception)
      : base(id, DiagnosticSeverity.Error, $"Runtime failed to initialize ({languageIdentity}) {exception}")
    {
      if (languageIdentity is null)
        throw new ArgumentNullException(nameof(languageIdentity));

      // A null exception is refused, so a true result from TryGetException always comes with a
      // non-null exception.
      if (exception is null)
        throw new ArgumentNullException(nameof(exception));

      _exception = exception;
      _hasException = true;
    }

    /// <summary>
    /// Determines whether the underlying exception that caused this diagnostic has been provided.
    /// </summary>
    /// <param name="exception">When this method returns, contains the actual exception associated
    /// with this diagnostic; otherwise, it contains a <c>null</c> result. This parameter is treated as uninitialized.</param>
    /// <returns>
    ///   <c>true</c> is an exception object is provided; <c>false</c> otherwise.
    /// </returns>
    public bool TryGetException(out Exception exception)
    {
      // This is set first so the out value is null on the false path.
      exception = null;

      if (_hasException)
      {
        exception = _exception;
        return true;
      }

      return false;
    }
  }
}
