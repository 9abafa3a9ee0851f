using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a diagnostic error that was raised during runtime initialization that
  /// was cancelled by the user.
  /// </summary>
  /// <seealso cref="Diagnostic" />
  public class RuntimeInitCancelledError : Diagnostic
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeInitCancelledError" /> class.
    /// </summary>
    /// <param name="id">The identifier.</param>
    /// <param name="languageIdentity">The language identity.</param>
    public RuntimeInitCancelledError(string id, LanguageIdentity languageIdentity)
      : base(id, DiagnosticSeverity.Error, $"Runtime initialization cancelled by user ({languageIdentity})")
    { }
  }
}
