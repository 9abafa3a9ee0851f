/*
 * Builds a storage entry from a code item's language spec, URI and title.
 */
using Rhino.Runtime.Code.Storage;
using System;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// An entry within a library.
    /// </summary>
    public class LibraryEntry : StorageEntry
    {
        public LibraryEntry(ICode code, LanguageSpec spec) : base(code.LanguageSpec, code.Uri, code.Title)
        {
            // The given spec is used only when its family matches the code's, otherwise the code's
            // own spec stays.
            m_hasSpec = code.LanguageSpec.Taxon.Family == spec.Taxon.Family;
            LanguageSpec = m_hasSpec ? spec : code.LanguageSpec;
        }
    }
}
