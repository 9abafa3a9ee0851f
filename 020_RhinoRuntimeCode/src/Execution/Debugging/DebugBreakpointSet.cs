/*
 * Holds a debug session's breakpoints in a hash set and lets callers toggle, add, remove and
 * retarget them. Each operation raises Changed once, and only when something actually changed;
 * Clear is the exception and always raises it. Queries limited to one code go through the
 * WhereBreaks and WhereReferences helpers. Retargeting swaps in new CodeReferenceBreakpoint
 * instances instead of editing the old ones, because the reference also sets the hash. The whole
 * set is serialized as one array of breakpoints.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution.Debugging {

  public class DebugBreakpointSet : IEnumerable<DebugBreakpoint>, ISerializable {
    public event DebugBreakpointCollectionChangedEventHandler Changed;

    protected readonly HashSet<DebugBreakpoint> m_breakpoints;

    [DataConstructor]
    public DebugBreakpointSet() {
      m_breakpoints = new HashSet<DebugBreakpoint>();
    }

    public DebugBreakpointSet(IEnumerable<DebugBreakpoint> breakpoints) {
      m_breakpoints = new HashSet<DebugBreakpoint>(breakpoints);
    }

    /// <summary>
    /// All returns true over an empty set, so AreActive is true when there are no breakpoints,
    /// while HasActive is false.
    /// </summary>
    public bool AreActive() {
      return m_breakpoints.All(bp => bp.IsActive);
    }

    public bool AreActive(ICode code) {
      return this.WhereBreaks(code).All(bp => bp.IsActive);
    }

    public bool HasActive() {
      return m_breakpoints.Any(bp => bp.IsActive);
    }

    public bool HasActive(ICode code) {
      return this.WhereBreaks(code).Any(bp => bp.IsActive);
    }

    /// <summary>
    /// Every breakpoint is forced active. hasChanges records whether at least one was inactive
    /// before, so a set that is already fully active raises no event.
    /// </summary>
    public void Activate() {
      bool hasChanges = false;
      foreach (var breakpoint in m_breakpoints) {
        hasChanges |= !breakpoint.IsActive;
        breakpoint.IsActive = true;
      }

      if (hasChanges)
        OnSetChanged();
    }

    public void Activate(ICode code) {
      var breakpoints = this.WhereBreaks(code).ToArray();

      bool hasChanges = false;
      foreach (var breakpoint in breakpoints) {
        hasChanges |= !breakpoint.IsActive;
        breakpoint.IsActive = true;
      }

      if (hasChanges)
        OnSetChanged();
    }

    /// <summary>
    /// The breakpoint is toggled even if it is not in this set, and Changed still fires when its
    /// state flips.
    /// </summary>
    public void Activate(DebugBreakpoint breakpoint) {
      var hasChanges = !breakpoint.IsActive;
      breakpoint.IsActive = true;

      if (hasChanges)
        OnSetChanged();
    }

    public void Deactivate() {
      bool hasChanges = false;
      foreach (var breakpoint in m_breakpoints) {
        hasChanges |= breakpoint.IsActive;
        breakpoint.IsActive = false;
      }

      if (hasChanges)
        OnSetChanged();
    }

    public void Deactivate(ICode code) {
      var breakpoints = this.WhereBreaks(code).ToArray();

      bool hasChanges = false;
      foreach (var breakpoint in breakpoints) {
        hasChanges |= breakpoint.IsActive;
        breakpoint.IsActive = false;
      }

      if (hasChanges)
        OnSetChanged();
    }

    public void Deactivate(DebugBreakpoint breakpoint) {
      var hasChanges = breakpoint.IsActive;
      breakpoint.IsActive = false;

      if (hasChanges)
        OnSetChanged();
    }

    public void Add(DebugBreakpoint breakpoint) {
      // HashSet.Add returns false for a breakpoint equal to one already present, so duplicates are
      // ignored and raise no event.
      if (m_breakpoints.Add(breakpoint))
        OnSetChanged();
    }

    public void Add(IEnumerable<DebugBreakpoint> breakpoints) {
      bool isAdded = false;
      foreach (var breakpoint in breakpoints)
        isAdded |= m_breakpoints.Add(breakpoint);

      if (isAdded)
        OnSetChanged();
    }

    public void Remove(DebugBreakpoint breakpoint) {
      if (m_breakpoints.Remove(breakpoint))
        OnSetChanged();
    }

    public void Remove(IEnumerable<DebugBreakpoint> breakpoints) {
      bool isRemoved = false;
      foreach (var breakpoint in breakpoints)
        isRemoved |= m_breakpoints.Remove(breakpoint);

      if (isRemoved)
        OnSetChanged();
    }

    /// <summary>
    /// Raises Changed even when the set was already empty.
    /// </summary>
    public void Clear() {
      m_breakpoints.Clear();
      OnSetChanged();
    }

    /// <summary>
    /// WhereBreaks chooses what is removed for the code, while RemoveReferences goes by URI through
    /// WhereReferences. Both copy the matches with ToArray because Remove changes the set being
    /// enumerated.
    /// </summary>
    public void RemoveBreakpoints(ICode code) {
      Remove(this.WhereBreaks(code).ToArray());
    }

    public void RemoveReferences(ICode code) {
      RemoveReferences(code.Uri);
    }

    public void RemoveReferences(Uri uri) {
      Remove(this.WhereReferences(uri).ToArray());
    }

    public void UpdateReferences(Uri uri, ICode code) {
      var hasChanges = false;
      // The matches are copied with ToArray before the loop, because removing and adding entries
      // while enumerating the HashSet would throw. hasChanges is set for every match, even when
      // the replacement equals an entry already present.
      foreach (var breakpoint in m_breakpoints.OfType<CodeReferenceBreakpoint>().Where(b => b.Reference.References(uri)).ToArray()) {
        var breakpointWithNewRef = breakpoint.With(code);

        m_breakpoints.Remove(breakpoint);
        m_breakpoints.Add(breakpointWithNewRef);

        hasChanges = true;
      }

      if (hasChanges)
        OnSetChanged();
    }

    public void UpdateReferences(Uri uri, Uri newUri) {
      var hasChanges = false;
      foreach (var breakpoint in m_breakpoints.OfType<CodeReferenceBreakpoint>().Where(b => b.Reference.References(uri)).ToArray()) {
        var breakpointWithNewRef = breakpoint.With(newUri);

        m_breakpoints.Remove(breakpoint);
        m_breakpoints.Add(breakpointWithNewRef);

        hasChanges = true;
      }

      if (hasChanges)
        OnSetChanged();
    }

    public void ReplaceReferences(ICode code, IEnumerable<CodeReferenceBreakpoint> breakpoints) {
      ReplaceReferences(code.Uri, breakpoints);
    }

    /// <summary>
    /// Breakpoints that reference the URI are removed first and the given ones are added
    /// afterwards. An incoming breakpoint equal to a removed one is therefore re-added, and the
    /// pair still counts as a change.
    /// </summary>
    public void ReplaceReferences(Uri uri, IEnumerable<CodeReferenceBreakpoint> breakpoints) {
      bool isChanged = false;
      foreach (var breakpoint in this.WhereReferences(uri).ToArray())
        isChanged |= m_breakpoints.Remove(breakpoint);

      foreach (var breakpoint in breakpoints)
        isChanged |= m_breakpoints.Add(breakpoint);

      if (isChanged)
        OnSetChanged();
    }

    protected virtual void OnSetChanged() {
      Changed?.Invoke(this);
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

    public virtual IEnumerator<DebugBreakpoint> GetEnumerator() {
      return m_breakpoints.GetEnumerator();
    }

    public void Read(IReader reader) {
      using (var group = reader.ToArray<DebugBreakpoint>()) {
        DebugBreakpoint[] breakpoints;
        // The current contents are replaced only when an array was read; if nothing was read, the
        // set stays as it was.
        if (group.TryReadArray(out breakpoints)) {
          m_breakpoints.Clear();
          m_breakpoints.UnionWith(breakpoints);
        }
      }
    }

    public void Write(IWriter writer) {
      // An empty set writes nothing, and Read treats a missing array as leaving the set unchanged.
      if (m_breakpoints.Count > 0) {
        using (var group = writer.ToArray<DebugBreakpoint>()) {
          group.WriteArray(m_breakpoints);
        }
      }
    }
  }

}
