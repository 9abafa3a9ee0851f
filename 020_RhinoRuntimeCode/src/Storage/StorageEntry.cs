/*
 * Reads code text from the storage at a Uri and works out which language should build a code
 * object from it. The language spec either comes from the caller, which sets m_hasSpec and stops
 * any later query, or is queried from the languages registry using this entry. Read loads the text
 * once, guarded by m_read. TryRead and its async form turn any failure into false, and
 * TryReadLanguageSpec repeats the spec query after a successful read unless the spec was given.
 * CreateCode resolves the language and passes it the Id and the storage at Uri.
 */
using System;

using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Languages;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageEntry : Template, ICodeDeferred
    {
        /// <summary>
        /// True when a constructor was given the spec, so SetLanguageSpec and CreateCode skip
        /// querying.
        /// </summary>
        protected bool m_hasSpec;
        /// <summary>
        /// Set after a successful Read, so later reads return without loading the storage again.
        /// </summary>
        protected bool m_read;

        public virtual async Task<bool> TryReadLanguageSpecAsync()
        {
            if (await TryReadAsync())
            {
                SetLanguageSpec();
                return true;
            }
            return false;
        }
        public virtual bool TryReadLanguageSpec()
        {
            if (TryRead())
            {
                SetLanguageSpec();
                return true;
            }
            return false;
        }

        public async Task<bool> TryReadAsync()
        {
            // Exceptions of every type are swallowed here and reported as false.
            try
            {
                await ReadAsync();
                return true;
            }
            catch { }

            return false;
        }
        public bool TryRead()
        {
            try
            {
                Read();
                return true;
            }
            catch { }

            return false;
        }

        public virtual Task ReadAsync()
        {
            Read();
            return Task.CompletedTask;
        }
        public virtual void Read()
        {
            if (m_read)
                return;

            // If loading throws, m_read stays false and the next call tries again. With no
            // encoding passed, the characters are decoded by detecting the encoding from the
            // bytes, falling back to UTF-8.
            var state = Uri.GetStorage().Load();
            Text = StorageCharData.GetCharacters(state.Data);

            m_read = true;
        }

        public override Code CreateCode()
        {
            var spec = LanguageSpec;
            // Without an explicit spec the query is repeated, and if it succeeds its result is
            // used instead of LanguageSpec for this call.
            if (!m_hasSpec && RhinoCode.Languages.TryQuerySpec(this, out var querySpec))
                spec = querySpec;

            if (RhinoCode.Languages.TryResolveLanguage(spec, out var language))
                return language.CreateCode(Id, Uri.GetStorage());

            // Reached when no language resolves from the spec.
            throw new LanguageMissingException(this);
        }

        #region constructors
        [DataConstructor]
        protected StorageEntry() { }

        public StorageEntry(Uri uri)
        {
            Uri = uri;
            if (Uri is null)
                throw new ArgumentNullException(nameof(uri));

            SetTitle(Uri);
            SetLanguageSpec();
        }
        public StorageEntry(Uri uri, string title) : this(uri)
        {
            Title = title;
        }

        public StorageEntry(LanguageSpec spec, Uri uri)
        {
            Uri = uri;
            if (Uri is null)
                throw new ArgumentNullException(nameof(uri));

            SetTitle(Uri);
            LanguageSpec = spec;

            m_hasSpec = true;
        }
        public StorageEntry(LanguageSpec spec, Uri uri, string title)
            : this(spec, uri)
        {
            Title = title;
        }

        /// <summary>
        /// An entry for the location of a code, with its id, language and title.
        /// </summary>
        public StorageEntry(ICode code)
            : this(code.LanguageSpec, code.Uri, code.Title)
        {
            Id = code.Id;
        }
        #endregion

        #region methods
        public override bool Equals(ICode other)
        {
            return other is not null && this.EqualsUri(other);
        }

        protected override void SetLanguageSpec()
        {
            if (m_hasSpec)
                return;

            // The previous flag is saved and restored after the query, so a Read reached during
            // the query returns early without leaving a real read marked undone.
            bool read = m_read;
            m_read = true; // prevent loading in case the location does refer to an existing file

            LanguageSpec = RhinoCode.Languages.QuerySpec(this);

            m_read = read;
        }
        #endregion

        #region I/O
        /// <summary>
        /// The keys must stay the same as the ones Write uses.
        /// </summary>
        public override void Read(IReader reader)
        {
            ReadLanguageSpec(reader, "language");
            ReadTitle(reader, "title");
            ReadUri(reader, "uri");
        }
        public override void Write(IWriter writer)
        {
            WriteLanguageSpec(writer, "language");
            WriteTitle(writer, "title");
            WriteUri(writer, "uri");
        }
        #endregion
    }
}
