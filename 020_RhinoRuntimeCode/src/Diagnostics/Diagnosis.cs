/*
 * Holds a fixed, ordered list of diagnostics from one operation, dropping null entries at
 * construction so every indexed or enumerated item is non-null. The error queries filter by
 * severity again on each call, and ToString puts each diagnostic's text on its own line.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// The diagnostics one operation gave, in the order it gave them. It does not change.
  /// </summary>
  public sealed class Diagnosis : IReadOnlyList<Diagnostic>
  {
    /// <summary>
    /// A shared instance with no diagnostics; because the array is never changed after
    /// construction, one instance can serve every caller.
    /// </summary>
    public static Diagnosis Empty { get; } = new Diagnosis(Array.Empty<Diagnostic>());

    readonly Diagnostic[] m_diagnostics;

    public Diagnosis(Diagnostic diagnostic)
    {
      m_diagnostics = diagnostic is null ? Array.Empty<Diagnostic>() : new[] { diagnostic };
    }

    public Diagnosis(IEnumerable<Diagnostic> diagnostics)
    {
      // A null sequence gives an empty diagnosis. ToArray takes a snapshot, so later changes to
      // the source sequence do not show here.
      m_diagnostics = diagnostics?.Where(d => d is not null).ToArray() ?? Array.Empty<Diagnostic>();
    }

    public int Length => m_diagnostics.Length;
    public int Count => m_diagnostics.Length;
    public Diagnostic this[int index] => m_diagnostics[index];

    public bool HasErrors => m_diagnostics.Any(d => d.Severity == DiagnosticSeverity.Error);
    public IEnumerable<Diagnostic> Errors => m_diagnostics.Where(d => d.Severity == DiagnosticSeverity.Error);

    public IEnumerator<Diagnostic> GetEnumerator() => ((IEnumerable<Diagnostic>)m_diagnostics).GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

    public override string ToString() => string.Join(Environment.NewLine, m_diagnostics.Select(d => d.ToString()));
  }
}
