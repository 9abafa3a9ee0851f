using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a library path with a language spec.
    /// </summary>
    public class LibraryPath : ILibraryPath, ISerializable, IEquatable<ILibraryPath>, IComparable<LibraryPath>, IComparable
    {
        /// <summary>
        /// Gets the language spec of this <see cref="LibraryPath" />.
        /// </summary>
        /// <value>
        /// The language spec of this <see cref="LibraryPath" />.
        /// </value>
        public LanguageSpec LanguageSpec { get; private set; } = LanguageSpec.Any;

        /// <summary>
        /// Gets the <see cref="Uri" /> of this <see cref="LibraryPath" />.
        /// </summary>
        /// <value>
        /// The <see cref="Uri" /> of this <see cref="LibraryPath" />.
        /// </value>
        public Uri Uri { get; private set; } = StorageExtensions.EmptyUri;

        /// <inheritdoc />
        public bool IsRoot { get; private set; } = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryPath" /> class.
        /// </summary>
        [DataConstructor]
        protected LibraryPath()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryPath" /> class.
        /// </summary>
        /// <param name="uri">The uri.</param>
        /// <exception cref="System.ArgumentNullException">uri</exception>
        public LibraryPath(Uri uri) : this(LanguageSpec.Any, uri)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryPath" /> class.
        /// </summary>
        /// <param name="spec">The language spec.</param>
        /// <param name="uri">The uri.</param>
        /// <exception cref="System.ArgumentNullException">
        /// spec
        /// or
        /// uri
        /// </exception>
        public LibraryPath(LanguageSpec spec, Uri uri)
        {
            // A null spec or uri is rejected here, so a constructed path always has both; only the
            // data constructor can leave the defaults, Any and the empty uri.
            if (spec == null)
                throw new ArgumentNullException(nameof(spec));

            if (uri == null)
                throw new ArgumentNullException(nameof(uri));

            LanguageSpec = spec;
            Uri = uri;
            // IsRoot is true only for the empty uri, so a path made from any other uri is not a
            // root. The data constructor keeps the initializer value of true.
            IsRoot = uri.Equals(StorageExtensions.EmptyUri);
        }

        #region Transformation

        /// <inheritdoc />
        public bool IsBaseOf(ILibraryPath path)
        {
            return LibraryExtensions.IsBaseOf(this, path.Uri);
        }

        /// <inheritdoc />
        public bool IsBaseOf(Uri uri)
        {
            return LibraryExtensions.IsBaseOf(this, uri);
        }

        /// <inheritdoc />
        public bool IsParentOf(ILibraryPath path)
        {
            return LibraryExtensions.IsParentOf(this, path.Uri);
        }

        /// <inheritdoc />
        public bool IsParentOf(Uri uri)
        {
            return LibraryExtensions.IsParentOf(this, uri);
        }

        /// <inheritdoc />
        public Uri ToRelative(ILibrary library)
        {
            return LibraryExtensions.ToRelative(this, library);
        }

        /// <inheritdoc />
        public Uri ToAbsolute(ILibrary library)
        {
            return LibraryExtensions.ToAbsolute(this, library);
        }

        #endregion

        #region Comparable

        /// <inheritdoc />
        public static bool operator !=(LibraryPath left, LibraryPath right)
        {
            return !(left == right);
        }

        /// <inheritdoc />
        public static bool operator ==(LibraryPath left, LibraryPath right)
        {
            // Two null references compare equal without calling Equals. Equality looks only at the
            // Uri, so paths that differ only in language spec are equal.
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        /// <inheritdoc />
        public static bool operator >(LibraryPath left, LibraryPath right)
        {
            // A null right side is smaller than any non-null left, and null is not greater than
            // null.
            if (right is null)
                return left != null;

            return !(left is null) && left.CompareTo(right) > 0;
        }

        /// <inheritdoc />
        public static bool operator <(LibraryPath left, LibraryPath right)
        {
            if (left is null)
                return right != null;

            return left.CompareTo(right) < 0;
        }

        /// <inheritdoc />
        public static bool operator >=(LibraryPath left, LibraryPath right)
        {
            // Anything, including null, is greater than or equal to a null right side.
            if (right is null)
                return true;

            return !(left is null) && left.CompareTo(right) >= 0;
        }

        /// <inheritdoc />
        public static bool operator <=(LibraryPath left, LibraryPath right)
        {
            if (left is null)
                return true;

            return left.CompareTo(right) <= 0;
        }

        /// <inheritdoc />
        public int CompareTo(LibraryPath other)
        {
            // A path without a uri sorts before any non-null other, and equal only to null.
            if (Uri is null)
            {
                return !(other is null) ? -1 : 0;
            }

            if (other is null || other.Uri is null)
            {
                // We are not null, so always greater
                return 1;
            }

            // Ordering uses the normalized path strings compared ordinally, so it is
            // case-sensitive and culture-independent. The language spec plays no part.
            var l = Uri.ToNormPath();
            var r = other.Uri.ToNormPath();
            return string.Compare(l, r, StringComparison.Ordinal);
        }

        /// <inheritdoc />
        public int CompareTo(object obj)
        {
            // An object that is not a LibraryPath becomes null here and so sorts before this path.
            return CompareTo(obj as LibraryPath);
        }

        #endregion

        #region Equatable

        /// <inheritdoc />
        public virtual bool Equals(ILibraryPath other) => other != null && Uri == other.Uri;

        /// <inheritdoc />
        public override bool Equals(object obj) => Equals(obj as ILibraryPath);

        #endregion

        #region Hashable

        /// <inheritdoc />
        public override int GetHashCode() => Uri.GetHashCode();

        #endregion

        #region String

        /// <inheritdoc />
        public override string ToString() => Uri.ToString();

        #endregion

        #region Serializable

        /// <inheritdoc />
        public virtual void Read(IReader reader)
        {
            // IsRoot is read, not derived from the uri. A missing "root" key leaves it true, and a
            // missing "language" key leaves Any.
            Uri = reader.ReadUri("uri");

            if (reader.TryReadBoolean("root", out var isRoot))
                IsRoot = isRoot;
            if (reader.TryRead("language", out LanguageSpec spec))
                LanguageSpec = spec;
        }

        /// <inheritdoc />
        public virtual void Write(IWriter writer)
        {
            writer.WriteUri("uri", Uri);
            // Only a false root flag is written; the reader falls back to true, so the round trip
            // holds.
            if (!IsRoot)
                writer.WriteBoolean("root", IsRoot);
            // Any is left out and restored by the reader's default. Both sides are compared as
            // RegistryVersionedSpec, so that type decides the equality used.
            if ((RegistryVersionedSpec)LanguageSpec != (RegistryVersionedSpec)LanguageSpec.Any)
                writer.Write("language", LanguageSpec);
        }

        #endregion
    }
}
