using Rhino.Runtime.Code.Registry;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Enumerable set of language registry entries with lookup by identity and by latest version;
    /// m_entries must be assigned by a subclass before use.
    /// </summary>
    public class LanguageRegistryEntrySet : IEnumerable<LanguageRegistryEntry>
    {
        /// <summary>
        /// Each query instance owns its own set; it is never shared between queries.
        /// </summary>
        protected HashSet<LanguageRegistryEntry> m_entries;
        /// <summary>
        /// Finds the first entry with the exact major, minor, and (case insensitive) family matching that of the provided <paramref name="id"/> name to 
        /// return. This will throw an exception if entry matches the given specification and run-time environment can't be found.
        /// </summary>
        /// <param name="id"><see cref="LanguageIdentity"/> with this spec parameters to find an entry match.</param>
        /// <returns>The first entry to match this spec, and this language runtime environment, if none found, throws an exception.</returns>
        public LanguageRegistryEntry OfIdentity(LanguageIdentity id) => m_entries.First(e => (RegistryVersionedSpec)e.Id == (RegistryVersionedSpec)id);
        /// <summary>
        /// Finds the latest, fuzzy spec matched in the entries of this query. In the case that this query contains no entries, <see langword="null"/> is returned.
        /// </summary>
        /// <returns>The latest entry of the entries of this query.</returns>
        public LanguageRegistryEntry QueryLatest() => QueryLatest(m_entries);
        /// <summary>
        /// Finds the latest entry of the provided/restricted version spec from entries of this query. In the case that no entry matches, <see langword="null"/> is returned.
        /// </summary>
        /// <param name="spec"><see cref="LanguageSpec"/> with this spec parameters to find an entry match where the version is the latest.</param>
        /// <returns>The latest entry matching the provided spec, or <see langword="null"/> if no such match could be made.</returns>
        public LanguageRegistryEntry QueryLatest(LanguageSpec spec) => QueryLatest(m_entries.Where(e => spec.Matches(e.Id)));
        /// <summary>
        /// Finds the latest entry of the provided/restricted entries. In the case that there are no entries, <see langword="null"/> is returned.
        /// </summary>
        /// <param name="entries">A set of <see cref="LanguageRegistryEntry"/>s.</param>
        /// <returns>The latest entry of the provided/restricted entries.</returns>
        protected static LanguageRegistryEntry QueryLatest(IEnumerable<LanguageRegistryEntry> entries)
        {
            // Stays null when entries is empty, which is how callers detect no match.
            LanguageRegistryEntry latest = null;
            // An empty Version is 0.0, so any real version beats it.
            var latestVersion = new Version();
            foreach (var entry in entries)
            {
                var entryVersion = entry.Id.Version.ToVersion();
                // Using >= means, among equal versions, the last one enumerated wins; with HashSet
                // input that choice is unordered.
                if (entryVersion >= latestVersion)
                {
                    latestVersion = entryVersion;
                    latest = entry;
                }
            }
            return latest;
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public virtual IEnumerator<LanguageRegistryEntry> GetEnumerator() => m_entries.GetEnumerator();
    }
}
