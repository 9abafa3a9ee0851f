using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Storage;

using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Text;

using IO = System.IO;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a set of packages and their referenced libraries.
/// </summary>
public class CompilePackageSet : IReadOnlyCollection<IPackage>
{
    #region properties and fields
    /// <summary>
    /// Gets the empty instance.
    /// </summary>
    public static CompilePackageSet Empty { get; } = new();

    /// <summary>
    /// The collection of packages by reference.
    /// </summary>
    protected readonly ImmutableDictionary<PackageSpecEntry, IPackage[]> m_map;

    /// <summary>
    /// Gets the signature of the package set.
    /// </summary>
    public string Signature { get; protected set; } = string.Empty;

    /// <summary>
    /// Gets the total number of packages in the set.
    /// </summary>
    public int Count { get; }
    #endregion

    #region constructors
    /// <summary>
    /// Creates a empty instance.
    /// </summary>
    protected CompilePackageSet()
    {
        // The empty set keeps an empty map, so its signature stays an empty string and its count
        // stays zero.
        m_map = ImmutableDictionary<PackageSpecEntry, IPackage[]>.Empty;
    }

    /// <summary>
    /// Creates a new package set.
    /// </summary>
    /// <param name="entries">The collection of package source entries.</param>
    public CompilePackageSet(IDictionary<PackageSpecEntry, IPackage[]> entries)
    {
        // Create immutable dictionary copy.
        var b = ImmutableDictionary.CreateBuilder<PackageSpecEntry, IPackage[]>();
        // Copying into an immutable map means later changes to the caller's dictionary do not
        // reach this set. A duplicate key in the input throws here.
        b.AddRange(entries);

        // Compute metrics.
        m_map = b.ToImmutable();
        // Count sums the packages across all entries, so a package listed under two entries counts
        // twice. For example, entries holding 2 and 3 packages give a count of 5.
        Count = m_map.Values.Sum(v => v.Length);

        // Compute signature.
        Signature = ComputeSignature(entries.Keys);
    }
    #endregion

    #region public methods
    /// <summary>
    /// Gets an enumerator of the package spec entries.
    /// </summary>
    public IEnumerable<PackageSpecEntry> GetEntries()
    {
        return m_map.Keys.AsEnumerable();
    }

    /// <summary>
    /// Gets the package references.
    /// </summary>
    /// <param name="framework">The target framework.</param>
    /// <param name="references">The compile references.</param>
    /// <returns>True if successful, otherwise false.</returns>
    public virtual bool TryGetReferences(
        TargetFramework framework, out IEnumerable<CompileReference> references)
    {
        // The hash set merges references that compare equal, so a library shared by several
        // packages shows up once.
        var refs = new HashSet<CompileReference>();
        foreach (var e in m_map)
        {
            foreach (var p in e.Value)
            {
                // The architecture always comes from the runtime and not from the caller, so only
                // the framework varies between calls.
                foreach (var l in p.GetLibraries(framework, RhinoCode.TargetArchitecture))
                {
                    var r = CompileReference.FromPath(l);
                    // The result of loading is ignored, so a reference that fails to load is still
                    // returned and the method always returns true.
                    r.TryLoad();
                    refs.Add(r);
                }
            }
        }
        references = refs;
        return true;
    }

    /// <summary>
    /// Gets the spec entry of the specified package.
    /// </summary>
    /// <param name="package">The package info.</param>
    /// <param name="entry">The spec entry if found, otherwise null.</param>
    /// <returns>True if found, otherwise false.</returns>
    public bool TryGetSpecEntry(
        IPackage package, out PackageSpecEntry? entry)
    {
        entry = null;
        foreach (var e in m_map)
        {
            foreach (var p in e.Value)
            {
                // This is a linear scan over every package, and it returns the first entry whose
                // list holds an equal package.
                if (p.Equals(package))
                {
                    entry = e.Key;
                    return true;
                }
            }
        }
        return false;
    }
    #endregion

    #region protected functions
    /// <summary>
    /// Computes the signature of the spec entries.
    /// </summary>
    /// <param name="entries">The spec entries.</param>
    /// <returns>The computed signature.</returns>
    protected string ComputeSignature(IEnumerable<PackageSpecEntry> entries)
    {
        // This reads the map assigned earlier in the constructor, so m_map must be set before this
        // call. An empty map gives an empty signature instead of a hash.
        if (m_map.Count == 0)
            return string.Empty;

        var sb = new StringBuilder();
        // Entry signatures are joined in the order the caller gives them, so the same entries in a
        // different order can give a different signature.
        foreach (var entry in entries)
            sb.Append(entry.Signature);
        return StorageData.ComputeSignature(Encoding.UTF8.GetBytes(sb.ToString()));
    }
    #endregion

    #region interface implementations
    /// <summary>
    /// Gets the slow enumerator of the source package.
    /// </summary>
    /// <returns>The package collection enumerator.</returns>
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
        return this.GetEnumerator();
    }

    /// <summary>
    /// Gets the enumerator of the source package.
    /// </summary>
    /// <returns>The package collection enumerator.</returns>
    public IEnumerator<IPackage> GetEnumerator()
    {
        foreach (var e in m_map)
            foreach (var p in e.Value)
                yield return p;
    }
    #endregion
}
