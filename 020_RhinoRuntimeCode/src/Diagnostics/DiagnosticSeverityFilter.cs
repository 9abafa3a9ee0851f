namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// Passes diagnostics of a severity or a more severe one. Changes raise Changed.
  /// </summary>
  public sealed class DiagnosticSeverityFilter : IDiagnosticFilter
  {
    DiagnosticSeverity m_severity;

    public DiagnosticSeverityFilter(DiagnosticSeverity severity) => m_severity = severity;

    public event DiagnosticSeverityFilterEventHandler Changed;

    public DiagnosticSeverity Severity
    {
      get => m_severity;
      set
      {
        if (m_severity == value) return;
        m_severity = value;
        Changed?.Invoke(this);
      }
    }

    // Lower values are more severe.
    public bool Matches(Diagnostic diagnostic) => diagnostic is not null && diagnostic.Severity <= m_severity;
  }
}
