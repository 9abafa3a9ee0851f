using System;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a library resource.
    /// </summary>
    public abstract class LibraryResource : ISerializable, IEquatable<LibraryResource>
    {
        /// <summary>
        /// Clones this <see cref="LibraryResource" />.
        /// </summary>
        /// <returns>A clone of this <see cref="LibraryResource" />.</returns>
        public abstract LibraryResource Clone();

        /// <summary>
        /// Gets the title of this <see cref="LibraryResource" />.
        /// </summary>
        /// <value>
        /// The title of this <see cref="LibraryResource" />.
        /// </value>
        public string Title { get; protected set; }

        /// <summary>
        /// Gets the uri of this <see cref="LibraryResource" />.
        /// </summary>
        /// <value>
        /// The uri of this <see cref="LibraryResource" />.
        /// </value>
        public Uri Uri { get; protected set; }

        /// <summary>
        /// Gets the identifier of this <see cref="LibraryResource" />.
        /// </summary>
        /// <value>
        /// The identifier of this <see cref="LibraryResource" />.
        /// </value>
        public Guid Id { get; protected set; } = Guid.NewGuid();

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryResource" /> class.
        /// </summary>
        [DataConstructor]
        protected LibraryResource()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryResource" /> class.
        /// </summary>
        /// <param name="resourceUri">The resource uri.</param>
        protected LibraryResource(Uri resourceUri)
        {
            Uri = resourceUri;
            // The title always comes from the uri's name. Read derives it the same way, so it is
            // never stored.
            Title = Uri.GetName();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryResource" /> class.
        /// </summary>
        /// <param name="id">The identifier.</param>
        /// <param name="resourceUri">The resource uri.</param>
        protected LibraryResource(Guid id, Uri resourceUri) : this(resourceUri)
        {
            Id = id;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryResource" /> class.
        /// </summary>
        /// <param name="resource">The resource.</param>
        protected LibraryResource(LibraryResource resource)
        {
            // A copy keeps the same Id, so a clone shares the identity of its source.
            Id = resource.Id;
            Title = resource.Title;
            Uri = resource.Uri;
        }

        #region Transformations

        /// <summary>
        /// Converts the uri of the resource to a relative uri based on the specified project uri.
        /// </summary>
        /// <param name="projectUri">The project uri.</param>
        /// <returns>A <see cref="LibraryResource" /> with a uri relative to the specified <paramref name="projectUri" />.</returns>
        public virtual LibraryResource ToRelativeResource(Uri projectUri)
        {
            LibraryResource rt = this;
            // With a relative project uri the method returns this same instance, not a clone.
            // Callers must not assume they got a copy.
            if (projectUri.IsAbsoluteUri)
            {
                rt = Clone();
                // Only absolute uris under the project uri are rewritten. Any other uri stays
                // unchanged in the clone.
                if (Uri.IsAbsoluteUri && projectUri.IsBaseOf(rt.Uri))
                    rt.Uri = StorageExtensions.GetRelativeUri(projectUri, rt.Uri);
            }

            return rt;
        }

        /// <summary>
        /// Converts the uri of the resource to an absolute uri based on the specified project uri.
        /// </summary>
        /// <param name="projectUri">The project uri.</param>
        /// <returns>A <see cref="LibraryResource" /> with a uri absolute to the specified <paramref name="projectUri" />.</returns>
        public virtual LibraryResource ToAbsoluteResource(Uri projectUri)
        {
            LibraryResource rt = this;
            if (projectUri.IsAbsoluteUri)
            {
                rt = Clone();
                if (!Uri.IsAbsoluteUri)
                    rt.Uri = new Uri(projectUri, Uri);
            }

            return rt;
        }

        #endregion

        #region Equatable

        /// <inheritdoc />
        public virtual bool Equals(LibraryResource other) => other != null && Uri.Equals(other.Uri);

        /// <inheritdoc />
        public override bool Equals(object obj) =>
            ReferenceEquals(this, obj) || Equals(obj as LibraryResource);

        #endregion

        #region Hashable

        /// <inheritdoc />
        public override int GetHashCode()
        {
            unchecked
            {
                // The hash uses only the uri, matching Equals, and a null uri hashes to 0.
                return Uri?.GetHashCode() ?? 0;
            }
        }

        #endregion

        #region Serializable

        /// <inheritdoc />
        public virtual void Read(IReader reader)
        {
            Id = reader.ReadGuid("id");
            Uri = reader.ReadUri("uri");
            // The title is rebuilt from the uri just read, since Write does not store it.
            Title = Uri.GetName();
        }

        /// <inheritdoc />
        public virtual void Write(IWriter writer)
        {
            // Only the id and uri are written; the title is derived again on Read.
            writer.WriteGuid("id", Id);
            writer.WriteUri("uri", Uri);
        }

        #endregion
    }
}
