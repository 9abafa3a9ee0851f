using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Diagnostics;

namespace RhinoCodeEditor;

/// <summary>
/// Queries on a code's diagnostics.
/// </summary>
public static class DiagnosticExtensions
{
  /// <summary>
  /// Whether any diagnostic is of the given severity.
  /// </summary>
  public static bool Any(this IEnumerable<Diagnostic> diagnostics, DiagnosticSeverity severity) => diagnostics.Any(d => d.Severity == severity);
}
