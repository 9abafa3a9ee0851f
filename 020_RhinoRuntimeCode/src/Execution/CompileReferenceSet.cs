using Rhino.Runtime.Code.Storage;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Event data for compile reference sets.
/// </summary>
public class CompileReferenceSetEventArgs : EventArgs
{
    /// <summary>
    /// The different kinds of information that will be received.
    /// </summary>
    public enum Kinds
    {
        Added,
        Removed,
        Reset
    }

    /// <summary>
    /// Gets the reference change kind.
    /// </summary>
    public Kinds Kind { get; }

    /// <summary>
    /// Creates a new instance.
    /// </summary>
    /// <param name="changeKind">The change kind to use.</param>
    public CompileReferenceSetEventArgs(Kinds changeKind)
    {
        Kind = changeKind;
    }
}

/// <summary>
/// Represents a set of reference per framework.
/// </summary>
public class CompileReferenceSet
{
    #region properties and fields
    /// <summary>
    /// Raised when the set has changed.
    /// </summary>
    public event CompileReferenceSetEventHandler? Changed;

    /// <summary>
    /// The framework used to retrieve references that apply to all targets.
    /// </summary>
    protected const TargetFramework.Kinds ANY_FW
        = TargetFramework.Kinds.Any;

    /// <summary>
    /// The references per framework.
    /// </summary>
    protected readonly Dictionary<
        TargetFramework.Kinds, HashSet<CompileReference>> m_refs
        = new Dictionary<TargetFramework.Kinds, HashSet<CompileReference>>();

    /// <summary>
    /// The cached signature of the set.
    /// </summary>
    protected string? m_signature = null;
    #endregion

    /// <summary>
    /// Iterates over all bare assembly references of this reference set.
    /// </summary>
    /// <returns>The reference enumerator.</returns>
    public IEnumerable<CompileReference> GetPathReferences()
    {
        // Only the framework-independent bucket is scanned, and plain assembly references whose
        // file is missing are skipped.
        foreach (var reference in GetFrameworkSet(ANY_FW))
            if (!reference.IsLibrary && reference.PathExists)
                yield return reference;
    }

    /// <summary>
    /// Iterates over all language library references of this reference set.
    /// </summary>
    /// <param name="framework">The target framework.</param>
    /// <returns>The reference enumerator.</returns>
    public IEnumerable<CompileReference> GetReferences(
        TargetFramework framework)
    {
        // Framework-independent libraries come first, followed by the framework-specific ones.
        return GetReferences(ANY_FW).Concat(GetReferences(framework.Kind));
    }

    /// <summary>
    /// Assigns a collection of references by replacing any existing reference.
    /// </summary>
    /// <param name="references">The collection of references.</param>
    public void Set(IEnumerable<CompileReference> references)
    {
        Set(references, ANY_FW);
    }

    /// <summary>
    /// Assigns a collection of references by replacing any existing reference.
    /// </summary>
    /// <param name="references">The collection of references.</param>
    /// <param name="framework">The target framework.</param>
    public void Set(
        IEnumerable<CompileReference> references, TargetFramework framework)
    {
        Set(references, framework.Kind);
    }

    /// <summary>
    /// Adds a new reference to the set.
    /// </summary>
    /// <param name="item">The reference to add.</param>
    /// <returns>True if the reference was successfully added, false otherwise.</returns>
    public bool Add(CompileReference item)
    {
        return Add(item, ANY_FW);
    }

    /// <summary>
    /// Adds a new reference to the set.
    /// </summary>
    /// <param name="item">The reference to add.</param>
    /// <param name="framework">The target framework.</param>
    /// <returns>True if the reference was successfully added, false otherwise.</returns>
    public bool Add(CompileReference item, TargetFramework framework)
    {
        return Add(item, framework.Kind);
    }

    /// <summary>
    /// Removes a reference from the set.
    /// </summary>
    /// <param name="item">The reference to remove.</param>
    /// <returns>True if the reference was successfully removed, false otherwise.</returns>
    public bool Remove(CompileReference item)
    {
        return Remove(item, ANY_FW);
    }

    /// <summary>
    /// Removes a reference from the set.
    /// </summary>
    /// <param name="item">The reference to remove.</param>
    /// <param name="framework">The target framework.</param>
    /// <returns>True if the reference was successfully removed, false otherwise.</returns>
    public bool Remove(CompileReference item, TargetFramework framework)
    {
        return Remove(item, framework.Kind);
    }

    #region internal methods
    /// <summary>
    /// Gets the unique, hash signature of this instance.
    /// </summary>
    public string Signature
    { get => m_signature ?? (m_signature = ComputeSignature()); }

    /// <summary>
    /// Iterates over all language library references of framework.
    /// </summary>
    /// <param name="framework">The target framework.</param>
    /// <returns>The reference enumerator.</returns>
    protected IEnumerable<CompileReference> GetReferences(
        TargetFramework.Kinds framework)
    {
        foreach (var reference in GetFrameworkSet(framework))
            if (reference.IsLibrary)
                yield return reference;
    }

    /// <summary>
    /// Adds a reference to the set.
    /// </summary>
    /// <param name="item">The item to add.</param>
    /// <param name="framework">The framework scope.</param>
    /// <returns>True if successful, otherwise false.</returns>
    protected virtual bool Add(
        CompileReference item, TargetFramework.Kinds framework)
    {
        var anyFramework = GetFrameworkSet(ANY_FW);
        var currentFramework = GetFrameworkSet(framework);
        // A reference already present for all frameworks counts as added, but no change event is
        // raised.
        if (anyFramework.Contains(item))
            return true;

        if (item is LibraryReference l)
        {
            // The snapshot lets entries be removed while looping. A new library replaces any
            // earlier library with the same name in this bucket, so at most one version per name
            // remains.
            var prev = currentFramework.OfType<LibraryReference>().ToArray();
            foreach (var fl in prev)
                if (fl.Library.Name.Equals(l.Library.Name))
                    currentFramework.Remove(fl);
        }

        if (currentFramework.Add(item))
        {
            OnSetChanged();
            // The Added event is raised only when the set really changes. The added reference is
            // passed as the sender.
            Changed?.Invoke(item,
                new CompileReferenceSetEventArgs(
                    CompileReferenceSetEventArgs.Kinds.Added));
            return true;
        }
        return false;
    }

    /// <summary>
    /// Assigns a collection of references by replacing any existing reference.
    /// </summary>
    /// <param name="references">The collection of references.</param>
    /// <param name="framework">The target framework.</param>
    protected virtual void Set(
        IEnumerable<CompileReference> references,
        TargetFramework.Kinds framework)
    {
        // Reading the signature here makes sure a value is cached before the reset, and
        // OnSetChanged below then clears it.
        _ = Signature;

        var anyFramework = GetFrameworkSet(ANY_FW);
        var currentFramework = GetFrameworkSet(framework);
        // Clearing comes first, so an empty input leaves the bucket empty and still raises Reset.
        currentFramework.Clear();
        foreach (var reference in references)
        {
            // For a specific framework, references already in the shared bucket are not copied
            // into it.
            if (framework != ANY_FW && anyFramework.Contains(reference))
                continue;

            if (reference is LibraryReference lref)
                currentFramework.RemoveWhere(r => r is LibraryReference
                    && ((LibraryReference)r).Library.Name.Equals(lref.Library.Name));
            currentFramework.Add(reference);
        }
        OnSetChanged();
        // The sender is an arbitrary first member of the set, or null when the set is empty.
        Changed?.Invoke(currentFramework.FirstOrDefault(),
            new CompileReferenceSetEventArgs(
                CompileReferenceSetEventArgs.Kinds.Reset));
    }

    /// <summary>
    /// Removes a reference from the set.
    /// </summary>
    /// <param name="item">The item to remove.</param>
    /// <param name="framework">The target framework.</param>
    /// <returns>True if successful, otherwise false.</returns>
    protected virtual bool Remove(
        CompileReference item,
        TargetFramework.Kinds framework)
    {
        // Only the given bucket is searched, so removing a shared reference through a specific
        // framework fails and returns false.
        if (GetFrameworkSet(framework).Remove(item))
        {
            OnSetChanged();
            Changed?.Invoke(item,
                new CompileReferenceSetEventArgs(
                    CompileReferenceSetEventArgs.Kinds.Removed));
            return true;
        }
        return false;
    }
    #endregion

    #region utilities
    /// <summary>
    /// Initializes a new instance of the CompileReferenceSet class.
    /// </summary>
    public CompileReferenceSet()
    {
        // The shared bucket exists from the start, so the path and library lookups on it always
        // find a set.
        m_refs[ANY_FW] = new HashSet<CompileReference>();
    }

    /// <summary>
    /// Gets the set of references for the specified target framework.
    /// </summary>
    /// <param name="framework">The target framework to retrieve.</param>
    protected HashSet<CompileReference> GetFrameworkSet(
        TargetFramework.Kinds framework)
    {
        // A bucket is created on first lookup, so even reads add empty entries to the map.
        if (!m_refs.TryGetValue(framework, out var set))
        {
            set = new HashSet<CompileReference>();
            m_refs[framework] = set;
        }
        return set;
    }

    /// <summary>
    /// Computes a unique hash signature of this collection
    /// </summary>
    /// <returns>The hash signature computed.</returns>
    protected string ComputeSignature()
    {
        var sb = new StringBuilder();
        // Signatures are joined in dictionary and hash set order, so equal contents built in a
        // different order may give a different signature.
        foreach (var r in m_refs.Values)
            foreach (var rf in r)
                sb.Append(rf.Signature);
        return StorageCharData.ComputeSignature(sb.ToString());
    }

    /// <summary>
    /// Refreshes this instance by clearing the signature;
    /// </summary>
    protected void OnSetChanged()
    {
        // Clearing the cache makes the next read of Signature compute it again.
        m_signature = null;
    }
    #endregion
}
