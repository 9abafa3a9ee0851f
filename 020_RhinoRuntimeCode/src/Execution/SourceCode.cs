/*
 * Describes a piece of script as text, title, Uri and language, and turns it into runnable Code
 * through CreateCode. Text can come directly from a string, from a Uri's storage, from an
 * IStorage, or from another ICode. The constructors apply an explicit title after any title taken
 * from storage, so the explicit one wins. The language is either given as a spec or set through
 * SetLanguageSpec. The TryCreate helpers wrap the throwing constructors. Equality and
 * serialization cover the same four values: title, text, Uri and language.
 */
using System;
using System.Runtime.CompilerServices;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    public class SourceCode : Template
    {
        #region Creation
        /// <summary>
        /// Any exception from the constructor, including a null Uri or a storage failure, is
        /// caught; the method then returns false and sourceCode stays null.
        /// </summary>
        public static bool TryCreate(Uri uri, out SourceCode sourceCode)
        {
            sourceCode = null;
            try
            {
                sourceCode = new SourceCode(uri);
                return true;
            }
            catch
            {
            }
            return false;
        }

        
        public static bool TryCreate(LanguageSpec spec, Uri uri, out SourceCode sourceCode)
        {
            sourceCode = null;
            try
            {
                sourceCode = new SourceCode(spec, uri);
                return true;
            }
            catch
            {
            }
            return false;
        }

        public static bool TryCreate(Uri uri, string title, out SourceCode sourceCode)
        {
            sourceCode = null;
            try
            {
                sourceCode = new SourceCode(uri, title);
                return true;
            }
            catch
            {
            }
            return false;
        }
        
        public static bool TryCreate(LanguageSpec spec, Uri uri, string title, out SourceCode sourceCode)
        {
            sourceCode = null;
            try
            {
                sourceCode = new SourceCode(spec, uri, title);
                return true;
            }
            catch
            {
            }
            return false;
        }

        public static bool TryCreate(ICode code, out SourceCode sourceCode)
        {
            sourceCode = null;
            try
            {
                sourceCode = new SourceCode(code);
                return true;
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Creation from storage is tried before creation from the text. A code object made from
        /// storage keeps its own title only when HasUriTitle holds; otherwise this template's Title
        /// replaces it. Both paths then copy parameters through SetParams.
        /// </summary>
        public override Code CreateCode()
        {
            var language = this.GetLanguage();

            if (TryCreateCodeFromStorage(language, out var code))
            {
                if (!this.HasUriTitle())
                {
                    code.Title = Title;
                }

                code.SetParams(this);

                return code;
            }

            if (TryCreateCodeFromText(language, out code))
            {
                code.SetTitle(this);
                code.SetParams(this);
                return code;
            }

            // Reached only when neither storage nor text yields code for the language.
            throw new CodeException("Failed to create code from source");
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Parameterless constructor used by the serializer, which fills the values afterwards
        /// through Read.
        /// </summary>
        [DataConstructor]
        protected SourceCode() {}

        public SourceCode(string text)
        {
            InitText(text);
            SetLanguageSpec();
        }
        /// <summary>
        /// Uri is assigned before SetTitle(uri), so the title comes from the Uri, and the language
        /// is set last.
        /// </summary>
        public SourceCode(string text, Uri uri)
        {
            InitText(text);
            Uri = uri;
            SetTitle(uri);
            SetLanguageSpec();
        }

        public SourceCode(LanguageSpec spec, string text)
        {
            InitText(text);
            InitLanguageSpec(spec);
        }
        public SourceCode(LanguageSpec spec, string text, Uri uri)
        {
            InitText(text);
            InitLanguageSpec(spec);
            Uri = uri;
            SetTitle(uri);
        }


        public SourceCode(string title, string text)
        {
            InitText(text);
            InitTitle(title);
            SetLanguageSpec();
        }
        /// <summary>
        /// An explicit title is given, so unlike the text-and-Uri constructor this one does not
        /// derive a title from the Uri.
        /// </summary>
        public SourceCode(string title, string text, Uri uri)
        {
            InitText(text);
            InitTitle(title);
            Uri = uri;
            SetLanguageSpec();
        }

        public SourceCode(LanguageSpec spec, string title, string text)
        {
            InitText(text);
            InitTitle(title);
            InitLanguageSpec(spec);
        }
        public SourceCode(LanguageSpec spec, string title, string text, Uri uri)
        {
            InitText(text);
            InitTitle(title);
            InitLanguageSpec(spec);
            Uri = uri;
        }


        /// <summary>
        /// Text and title are both read from the Uri's storage; a null Uri throws
        /// ArgumentNullException.
        /// </summary>
        public SourceCode(Uri uri)
        {
            InitTextTitle(uri);
            Uri = uri;
            SetLanguageSpec();
        }
        public SourceCode(LanguageSpec spec, Uri uri)
        {
            InitTextTitle(uri);
            Uri = uri;
            InitLanguageSpec(spec);
        }

        
        
        /// <summary>
        /// InitTitle runs after InitTextTitle, so the given title overwrites the one read from
        /// storage.
        /// </summary>
        public SourceCode(Uri uri, string title)
        {
            InitTextTitle(uri);
            InitTitle(title);
            Uri = uri;
            SetLanguageSpec();
        }
        public SourceCode(LanguageSpec spec, Uri uri, string title)
        {
            InitTextTitle(uri);
            InitTitle(title);
            Uri = uri;
            InitLanguageSpec(spec);
        }


        public SourceCode(IStorage storage)
        {
            InitText(storage);
            InitTitle(storage.Title);
            Uri = storage.Uri;
            SetLanguageSpec();
        }
        public SourceCode(LanguageSpec spec, IStorage storage)
        {
            InitText(storage);
            InitTitle(storage.Title);
            Uri = storage.Uri;
            InitLanguageSpec(spec);
        }


        public SourceCode(IStorage storage, string title)
        {
            InitText(storage);
            InitTitle(title);
            Uri = storage.Uri;
            SetLanguageSpec();
        }
        public SourceCode(LanguageSpec spec, IStorage storage, string title)
        {
            InitText(storage);
            InitTitle(title);
            Uri = storage.Uri;
            InitLanguageSpec(spec);
        }

        /// <summary>
        /// Keeps the source's Id as well as its content. A source whose language is
        /// LanguageSpec.Any is treated as having no language, and SetLanguageSpec is used instead.
        /// </summary>
        public SourceCode(ICode code)
        {
            InitText(code);
            InitTitle(code.Title);

            Id = code.Id;

            Uri = code.Uri;

            if (code.LanguageSpec == LanguageSpec.Any)
            {
                SetLanguageSpec();
            }
            else
            {
                LanguageSpec = code.LanguageSpec;
            }
        }
        /// <summary>
        /// The given spec is taken as it is, even when the source has its own language.
        /// </summary>
        public SourceCode(LanguageSpec spec, ICode code)
        {
            InitText(code);
            InitTitle(code.Title);

            Id = code.Id;

            Uri = code.Uri;
            LanguageSpec = spec;
        }

        public SourceCode(ICode code, string title)
        {
            InitText(code);
            InitTitle(title);

            Id = code.Id;

            Uri = code.Uri;

            if (code.LanguageSpec == LanguageSpec.Any)
            {
                SetLanguageSpec();
            }
            else
            {
                LanguageSpec = code.LanguageSpec;
            }
        }
        public SourceCode(LanguageSpec spec, ICode code, string title)
        {
            InitText(code);
            InitTitle(title);

            Id = code.Id;

            Uri = code.Uri;

            LanguageSpec = spec;
        }
        
        void InitText(string text)
        {
            if (text is null)
            {
                throw new ArgumentNullException(nameof(text));
            }
            Text = text;
        }

        /// <summary>
        /// Stored text wins over the Uri. If the code has neither, Text is left unset.
        /// </summary>
        void InitText(ICode code)
        {
            if (code is null)
            {
                throw new ArgumentNullException(nameof(code));
            }

            if (code.HasText())
            {
                Text = code.Text;
            }
            else if (code.HasUri())
            {
                SetText(code.Uri.GetStorage());
            }
        }

        void InitText(IStorage storage)
        {
            if (storage is null)
            {
                throw new ArgumentNullException(nameof(storage));
            }

            SetText(storage);
        }

        void InitTitle(string title)
        {
            if (title is null)
            {
                throw new ArgumentNullException(nameof(title));
            }

            Title = title;
        }

        /// <summary>
        /// Pulls the text and title from the storage that the Uri resolves to, in one step.
        /// </summary>
        void InitTextTitle(Uri uri)
        {
            if (uri is null)
            {
                throw new ArgumentNullException(nameof(uri));
            }
            var storage = uri.GetStorage();
            SetText(storage);
            Title = storage.Title;
        }

        void InitLanguageSpec(LanguageSpec spec)
        {
            if (spec is null)
            {
                throw new ArgumentNullException(nameof(spec));
            }

            LanguageSpec = spec;
        }
        #endregion

        #region Equals

        /// <summary>
        /// Id is not compared, so two sources with equal title, text, Uri and language are equal
        /// even when their Ids differ.
        /// </summary>
        public override bool Equals(ICode other)
        {
            if (other is null)
            {
                return false;
            }

            return this.EqualsTitle(other)
                   && this.EqualsText(other)
                   && this.EqualsUri(other)
                   && this.EqualsLanguage(other);
        }
        #endregion

        #region ISerializable

        /// <summary>
        /// Reads the same keys that Write writes: language, title, text and uri.
        /// </summary>
        public override void Read(IReader reader)
        {
            ReadLanguageSpec(reader, "language");
            ReadTitle(reader, "title");
            ReadText(reader, "text");
            ReadUri(reader, "uri");
        }

        public override void Write(IWriter writer)
        {
            WriteLanguageSpec(writer, "language");
            WriteTitle(writer, "title");
            WriteText(writer, "text");
            WriteUri(writer, "uri");
        }
        #endregion
    }
}
