using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Default ILibrary implementation
    /// </summary>
    /// <typeparam name="TCode">The type of the code.</typeparam>
    public abstract class Library<TCode>
        : Library<ILibraryPath, TCode>
        where TCode : class, ICode
    {

        /// <summary>
        /// Initializes a new instance of the <see cref="Library{TCode}" /> class.
        /// </summary>
        [DataConstructor]
        protected Library() : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Library{TCode}" /> class.
        /// </summary>
        /// <param name="baseUri">The base URI.</param>
        /// <exception cref="ArgumentNullException">baseUri</exception>
        protected Library(Uri baseUri) : base(baseUri)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Library{TCode}" /> class.
        /// </summary>
        /// <param name="baseUri">The base URI.</param>
        /// <param name="collection">The collection.</param>
        /// <exception cref="System.ArgumentNullException">
        /// baseUri
        /// or
        /// collection
        /// </exception>
        /// <exception cref="System.ArgumentException">
        /// collection
        /// or
        /// baseUri
        /// </exception>
        protected Library(Uri baseUri, IEnumerable<TCode> collection)
            : base(baseUri, collection)
        {
        }

        /// <summary>
        /// Creates a new <see cref="LibraryPath"/> based on the specified uri.
        /// </summary>
        /// <param name="uri">The uri.</param>
        /// <returns>The created <see cref="LibraryPath"/>.</returns>
        protected override ILibraryPath CreatePath(Uri uri)
        {
            // Paths made by this library always carry LanguageSpec.Any, and they are roots only
            // when the uri equals the empty uri.
            return new LibraryPath(uri);
        }

        /// <summary>
        /// Creates a new shelf based on the specified arrays.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="paths">The paths.</param>
        /// <param name="codes">The codes.</param>
        /// <returns>A new shelf.</returns>
        protected override ILibraryShelf<ILibraryPath, TCode> CreateShelf(ILibraryPath path, IEnumerable<ILibraryPath> paths, IEnumerable<TCode> codes)
        {
            // The path, paths and codes are passed on as given. The shelf is typed on
            // ILibraryPath, the path type this class fixes in its base.
            return new LibraryShelf<TCode>(path, paths, codes);
        }
    }
}
