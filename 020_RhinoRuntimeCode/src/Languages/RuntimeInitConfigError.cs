using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a diagnostic error that was raised during runtime initialization related to
  /// a config issue.
  /// </summary>
  /// <seealso cref="Diagnostic" />
  public class RuntimeInitConfigError : Diagnostic
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeInitConfigError" /> class.
    /// </summary>
    /// <param name="id">The identifier.</param>
    /// <param name="languageIdentity">The language identity.</param>
    public RuntimeInitConfigError(string id, LanguageIdentity languageIdentity)
      : base(id, DiagnosticSeverity.Error, $"Runtime failed to initialize due to config error ({languageIdentity})")
    { }
  }
}
