using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a library shelf.
    /// </summary>
    /// <typeparam name="TPath">The type of the path.</typeparam>
    /// <typeparam name="TCode">The type of the code.</typeparam>
    public class LibraryShelf<TPath, TCode>
        : ILibraryShelf<TPath, TCode>, IEnumerable<TCode>
        where TPath : class, ILibraryPath
        where TCode : class, ICode

    {

        #region Properties

        /// <summary>
        /// The internal paths.
        /// </summary>
        protected TPath[] m_paths;
        /// <summary>
        /// The internal codes.
        /// </summary>
        protected TCode[] m_codes;

        /// <inheritdoc />
        ILibraryPath ILibraryShelf.Path => Path;

        /// <summary>
        /// Gets the path of this <see cref="LibraryShelf{TPath, TCode}" />.
        /// </summary>
        /// <value>
        /// The path of this <see cref="LibraryShelf{TPath, TCode}" />.
        /// </value>
        public TPath Path { get; private set; }

        #endregion

        #region Methods

        /// <inheritdoc />
        IEnumerable<ILibraryPath> ILibraryShelf.GetPaths() => GetPaths();

        /// <inheritdoc />
        IEnumerable<TPath> ILibraryShelf<TPath, TCode>.GetPaths() => GetPaths();

        /// <summary>
        /// Gets the paths of this <see cref="LibraryShelf{TPath, TCode}" />.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<TPath> GetPaths() => m_paths;

        /// <inheritdoc />
        IEnumerable<ICode> ILibraryShelf.GetCodes() => GetCodes();

        /// <inheritdoc />
        IEnumerable<TCode> ILibraryShelf<TPath, TCode>.GetCodes() => GetCodes();

        /// <summary>
        /// Gets the codes of this <see cref="LibraryShelf{TPath, TCode}" />.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<TCode> GetCodes() => m_codes;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryShelf{TPath, TCode}" /> class.
        /// </summary>
        [DataConstructor]
        protected LibraryShelf()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibraryShelf{TPath, TCode}" /> class.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="paths">The paths.</param>
        /// <param name="codes">The codes.</param>
        /// <exception cref="System.ArgumentNullException">
        /// path
        /// or
        /// paths
        /// or
        /// codes
        /// </exception>
        public LibraryShelf(
            TPath path,
            IEnumerable<TPath> paths,
            IEnumerable<TCode> codes)
        {
            // Null sequences are rejected, but empty ones are allowed and give empty arrays.
            if (path == null)
                throw new ArgumentNullException(nameof(path));
            if (paths == null)
                throw new ArgumentNullException(nameof(paths));
            if (codes == null)
                throw new ArgumentNullException(nameof(codes));

            // Path alone decides equality and the hash code; the paths and codes play no part.
            Path = path;
            // The sequences are copied into arrays in their given order. Later changes to the
            // source sequences do not reach the shelf.
            m_paths = paths.ToArray();
            m_codes = codes.ToArray();
        }

        #endregion

        #region Enumerable

        /// <inheritdoc />
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <inheritdoc />
        public IEnumerator<TCode> GetEnumerator()
        {
            // Enumerating a shelf yields its codes only, never its paths.
            foreach (var code in m_codes)
            {
                yield return code;
            }
        }

        #endregion

        #region Equatable

        /// <inheritdoc />
        public virtual bool Equals(ILibraryShelf other) => other != null && Path.Equals(other.Path);
        /// <inheritdoc />
        public override bool Equals(object obj) => ReferenceEquals(this, obj) || Equals(obj as ILibraryShelf);

        #endregion

        #region Hashable

        /// <inheritdoc />
        public override int GetHashCode() => Path.GetHashCode();

        #endregion

        #region Serializable

        /// <inheritdoc />
        public virtual void Read(IReader reader)
        {
            // Keys match those written by Write. Before Read runs, a shelf from the data
            // constructor has a null Path and null arrays.
            Path = reader.Read<TPath>("path");
            m_paths = reader.ReadArray<TPath>("paths");
            m_codes = reader.ReadArray<TCode>("codes");
        }

        /// <inheritdoc />
        public virtual void Write(IWriter writer)
        {
            writer.Write("path", Path);
            writer.WriteArray("paths", m_paths);
            writer.WriteArray("codes", m_codes);
        }

        #endregion
    }
}
