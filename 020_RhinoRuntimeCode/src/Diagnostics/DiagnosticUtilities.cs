namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// Helpers the runtime files import statically to make diagnostics.
  /// </summary>
  public static class DiagnosticUtilities
  {
    public static Diagnostic Error(string id, string message) => new Diagnostic(id, DiagnosticSeverity.Error, message);
    public static Diagnostic Warning(string id, string message) => new Diagnostic(id, DiagnosticSeverity.Warning, message);
  }
}
