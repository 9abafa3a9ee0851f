/*
 * Combines any number of diagnostic filters with logical AND and notifies listeners whenever a
 * filter is added or removed. An empty set passes every diagnostic, because All over no filters is
 * true.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// Filters that a diagnostic must all pass. Adding or removing one raises Changed.
  /// </summary>
  public sealed class DiagnosticFilterSet : IDiagnosticFilter, IEnumerable<IDiagnosticFilter>
  {
    readonly List<IDiagnosticFilter> m_filters = new List<IDiagnosticFilter>();

    public event DiagnosticFilterSetEventHandler Changed;

    public void Add(IDiagnosticFilter filter)
    {
      m_filters.Add(filter);
      // Raised after each add, including a duplicate, since the list accepts the same filter
      // twice.
      Changed?.Invoke(this);
    }

    public bool Remove(IDiagnosticFilter filter)
    {
      // Removing a filter that is not present leaves the set unchanged and raises no event.
      if (!m_filters.Remove(filter)) return false;
      Changed?.Invoke(this);
      return true;
    }

    public bool Matches(Diagnostic diagnostic) => m_filters.All(f => f.Matches(diagnostic));

    /// <summary>
    /// Filtering is deferred, so filters added or removed before the result is enumerated still
    /// affect it.
    /// </summary>
    public IEnumerable<Diagnostic> Filter(IEnumerable<Diagnostic> diagnostics) => diagnostics.Where(Matches);

    public IEnumerator<IDiagnosticFilter> GetEnumerator() => m_filters.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }
}
