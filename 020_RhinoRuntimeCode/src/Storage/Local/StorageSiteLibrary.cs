using System;
using System.Linq;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    /// <summary>
    /// Provides a base class for creating a Library that is slow to load and enumerate and pulls its contents from the local file system, provided it can be queried with one of the supported languages: <see cref="QuerySpec"/>
    /// </summary>
    public abstract class StorageSiteLibrary<TShelf, TPath, TCode> : Library<TShelf, TPath, TCode>, IStorageSiteLibrary
        where TShelf: LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// Whether hidden entries are enumerated.
        /// </summary>
        protected bool m_enumerateHidden;

        /// <summary>
        /// Gets or sets whether hidden entries are enumerated.
        /// </summary>
        public bool EnumerateHidden
        {
            get { return m_enumerateHidden; }
            set
            {
                if (value == m_enumerateHidden)
                    return;

                m_enumerateHidden = value;
                // A changed value triggers a library change so entries are reloaded under the new
                // setting.
                OnLibraryChanged();
            }
        }

        /// <summary>
        /// The language specification.
        /// </summary>
        protected LanguageSpec m_spec = LanguageSpec.Any;

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteLibrary"/> class.
        /// </summary>
        [DataConstructor]
        protected StorageSiteLibrary()
            : base()
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteLibrary"/> class.
        /// </summary>
        protected StorageSiteLibrary(Uri baseUri)
            : this(baseUri, LanguageSpec.Any)
        {
            // The chained constructor has already run the same check.
            if (!baseUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "baseUri");
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteLibrary"/> class.
        /// </summary>
        protected StorageSiteLibrary(Uri baseUri, LanguageSpec querySpec)
            : base(baseUri)
        {
            // Only file URIs are accepted, because entries are read from the local file system.
            if (!baseUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "baseUri");

            // Left as LanguageSpec.Any when the data constructor is used.
            m_spec = querySpec;
        }

        #region Abstract Members

        /// <summary>
        /// Extracts Code Entries from specified by path identifier string.
        /// </summary>
        /// <param name="path">The id representing the path of the entry</param>
        /// <returns>The created code entry.</returns>
        protected abstract TCode CreateEntry(Uri path);

        #endregion

        #region Overriden members
        /// <summary>
        /// Safely retrieves a known array of the codes in the library at indexer.
        /// </summary>
        /// <returns>A filtered array of the entries.</returns>
        protected override System.Collections.Generic.IEnumerable<TCode> SafeGetCodes()
        {
            // Filters lazily: the spec is matched each time the result is enumerated, not when it
            // is returned.
            return m_codes.Where(c => m_spec.Matches(c.LanguageSpec));
        }
        #endregion
    }
}
