/*
 * Keeps a mutable, unordered set of unique diagnostics, using Diagnostic equality so repeats with
 * the same id, severity, message and reference collapse into one. Each mutator calls OnSetChanged
 * only when the contents actually change, which gives subclasses a single hook for change
 * notification.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// A changing set of diagnostics (those of a code, say). Each change calls OnSetChanged once.
  /// </summary>
  public class DiagnosticSet : IReadOnlyCollection<Diagnostic>
  {
    protected readonly HashSet<Diagnostic> m_diagnostics = new HashSet<Diagnostic>();

    public DiagnosticSet() { }
    public DiagnosticSet(IEnumerable<Diagnostic> diagnostics) => m_diagnostics.UnionWith(diagnostics);

    public int Count => m_diagnostics.Count;
    public bool HasErrors => m_diagnostics.Any(d => d.Severity == DiagnosticSeverity.Error);

    public bool Contains(Diagnostic diagnostic) => m_diagnostics.Contains(diagnostic);

    public void Add(Diagnostic diagnostic)
    {
      if (m_diagnostics.Add(diagnostic))
        OnSetChanged();
    }

    public void UnionWith(IEnumerable<Diagnostic> diagnostics)
    {
      // HashSet.UnionWith does not report whether anything was added, so the counts before and
      // after are compared; adding only items already present raises no change.
      int count = m_diagnostics.Count;
      m_diagnostics.UnionWith(diagnostics);
      if (count != m_diagnostics.Count)
        OnSetChanged();
    }

    public void Set(IEnumerable<Diagnostic> diagnostics)
    {
      // Materialized once so the sequence is enumerated a single time for both the equality check
      // and the refill.
      var items = diagnostics.ToArray();
      // Replacing the contents with the same diagnostics, in any order, does nothing and raises no
      // notification.
      if (m_diagnostics.SetEquals(items))
        return;

      m_diagnostics.Clear();
      m_diagnostics.UnionWith(items);
      OnSetChanged();
    }

    public void Clear()
    {
      // Clearing an already empty set raises no change.
      if (m_diagnostics.Count == 0)
        return;

      m_diagnostics.Clear();
      OnSetChanged();
    }

    protected virtual void OnSetChanged() { }

    public IEnumerator<Diagnostic> GetEnumerator() => m_diagnostics.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }
}
