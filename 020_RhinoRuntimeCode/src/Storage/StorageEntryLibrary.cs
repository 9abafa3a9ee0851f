/*
 * Holds a caller-supplied set of StorageEntry objects as a plain library. It is the non-fast
 * counterpart of StorageEntryFastLibrary and applies the same language filtering when codes are
 * read.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Storage;

public class StorageEntryLibrary : Library<StorageEntry>, IStorageSiteLibrary
{
    public bool EnumerateHidden { get; set; }
    /// <summary>
    /// Constructors without a spec leave this at Any.
    /// </summary>
    protected LanguageSpec m_spec = LanguageSpec.Any;

    public StorageEntryLibrary(Uri baseUri) : base(baseUri)
    {
    }

    public StorageEntryLibrary(Uri baseUri, LanguageSpec entrySpec) : base(baseUri)
    {
        this.m_spec = entrySpec;
    }

    public StorageEntryLibrary(Uri baseUri, StorageEntry entry) : base(baseUri, new[] { entry })
    {
    }

    public StorageEntryLibrary(Uri baseUri, LanguageSpec entrySpec, StorageEntry entry) : base(baseUri, new[] { entry })
    {
        this.m_spec = entrySpec;
    }

    public StorageEntryLibrary(Uri baseUri, IEnumerable<StorageEntry> entries) : base(baseUri, entries)
    {
    }

    public StorageEntryLibrary(Uri baseUri, 
        LanguageSpec entrySpec, IEnumerable<StorageEntry> entries) : base(baseUri, entries)
    {
        this.m_spec = entrySpec;
    }

    protected override IEnumerable<StorageEntry> SafeGetCodes()
    {
        // The spec is checked on every enumeration rather than when entries are added.
        return m_codes.Where(c => this.m_spec.Matches(c.LanguageSpec));
    }
}
