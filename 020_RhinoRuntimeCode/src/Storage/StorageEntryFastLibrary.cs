/*
 * Holds a fixed, caller-supplied set of StorageEntry objects as a fast library. There is nothing
 * to load lazily, so every path reports as expanded, and expand and reduce finish at once. The
 * language spec is not applied when entries are stored; it is applied each time codes are read.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage;

public class StorageEntryFastLibrary : FastLibrary<StorageEntry>, IStorageSiteFastLibrary
{
    public bool EnumerateHidden { get; set; } 
    /// <summary>
    /// Stays Any for constructors that take no spec.
    /// </summary>
    protected LanguageSpec m_spec = LanguageSpec.Any;

    public StorageEntryFastLibrary(Uri baseUri) : base(baseUri)
    {
    }

    public StorageEntryFastLibrary(Uri baseUri, LanguageSpec entrySpec) : base(baseUri)
    {
        this.m_spec = entrySpec;
    }

    /// <summary>
    /// A single entry is wrapped in a one-element array for the base constructor.
    /// </summary>
    public StorageEntryFastLibrary(Uri baseUri, StorageEntry entry) : base(baseUri, new[] { entry })
    {
    }

    public StorageEntryFastLibrary(Uri baseUri, LanguageSpec entrySpec, StorageEntry entry) : base(baseUri, new[] { entry })
    {
        this.m_spec = entrySpec;
    }

    public StorageEntryFastLibrary(Uri baseUri, IEnumerable<StorageEntry> entries) : base(baseUri, entries)
    {
    }

    public StorageEntryFastLibrary(Uri baseUri, 
        LanguageSpec entrySpec, IEnumerable<StorageEntry> entries) : base(baseUri, entries)
    {
        this.m_spec = entrySpec;
    }

    /// <summary>
    /// All entries are supplied at construction, so every path counts as already expanded.
    /// </summary>
    public override bool IsExpanded(LibraryPath path)
    {
        return true;
    }

    /// <summary>
    /// Both Expand overloads return a completed task, so awaiting them costs nothing.
    /// </summary>
    public override Task Expand(LibraryPath path, CancellationToken token)
    {
        return Task.CompletedTask;
    }

    public override Task Expand(LibraryPath path, ILibraryFilter filter, CancellationToken token)
    {
        return Task.CompletedTask;
    }

    public override Task Reduce(LibraryPath path, CancellationToken token)
    {
        // no reduction tasks needed since there is no expansion / reduction tasks
        return Task.CompletedTask;
    }

    protected override IEnumerable<StorageEntry> SafeGetCodes()
    {
        // Filters lazily on each call, so entries whose language does not match m_spec stay in
        // m_codes but are never returned.
        return m_codes.Where(c => this.m_spec.Matches(c.LanguageSpec));
    }
}
