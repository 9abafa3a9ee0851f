/*
 * Defines the diagnostic severity scale, a one-method predicate for matching diagnostics, and
 * callbacks that receive a filter set or a severity filter.
 */
using Rhino.Runtime.Code.Serialization;


#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Diagnostics
{
  public delegate void DiagnosticFilterSetEventHandler(DiagnosticFilterSet filterSet);
  public delegate void DiagnosticSeverityFilterEventHandler(DiagnosticSeverityFilter filter);

  /// <summary>
  /// Values start at 1, so default(DiagnosticSeverity) is 0 and matches no member.
  /// </summary>
  public enum DiagnosticSeverity
  {
    [EnumValueName("error")] Error = 1,
    [EnumValueName("warning")] Warning = 2,
    [EnumValueName("info")] Info = 3,
    [EnumValueName("hint")] Hint = 4,
  }

  public interface IDiagnosticFilter
  {
    bool Matches(Diagnostic diagnostic);
  }
  
}
#pragma warning restore CS1591, CS1572, CS1573
