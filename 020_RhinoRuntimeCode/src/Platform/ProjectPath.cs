using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project path especialization for external projects.
    /// </summary>
    public sealed class ProjectPath
        : LibraryPath
    {
        /// <summary>
        /// Gets the project identity associated with this path
        /// </summary>
        public Guid Id
        {
            // Identifies the referenced project; it is restored from the "id" key by Read.
            get;
            private set;
        }

        /// <summary>
        /// Gets a boolean value indicating whether the project is read-only.
        /// </summary>
        public bool IsReadOnly
        {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPath"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectPath()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPath"/> class with the specified project identity and URI.
        /// </summary>
        /// <param name="id">The project identity associated to this path.</param>
        /// <param name="uri">The URI associated to this path.</param>
        /// <param name="readOnly">(Optional) A booleam value indicating whether the project is read-only.</param>
        public ProjectPath(
            Guid id,
            Uri uri,
            bool readOnly = false)
            : this(id, uri, LanguageSpec.Any, readOnly)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPath"/> class with the specified URI and language specification.
        /// </summary>
        /// <param name="id">The project identity associated to this path.</param>
        /// <param name="uri">The URI associated to this path</param>
        /// <param name="languageSpec">The <see cref="LanguageSpec"/> associated to this path.</param>
        /// <param name="readOnly">(Optional) A booleam value indicating whether the project is read-only.</param>
        public ProjectPath(
            Guid id,
            Uri uri,
            LanguageSpec languageSpec,
            bool readOnly = false)
            : base(languageSpec, uri)
        {
            Id = id;
            IsReadOnly = readOnly;
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectPath"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public override void Read(IReader reader)
        {
            // The language and URI are read by the base class; this Read handles the id and the
            // read-only flag.
            base.Read(reader);
            Id = reader.ReadGuid("id");

            // A missing readOnly key leaves the default of false.
            if (reader.TryReadBoolean("readOnly", out var readOnly))
            {
                IsReadOnly = readOnly;
            }
        }

        /// <summary>
        /// Writes properties from the <see cref="ProjectPath"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public override void Write(IWriter writer)
        {
            base.Write(writer);
            writer.WriteGuid("id", Id);

            // The flag is written only when true, because an absent key already reads back as
            // false.
            if (IsReadOnly)
            {
                writer.WriteBoolean("readOnly", IsReadOnly);
            }
        }
    }
}
