using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a library collection for a project.
    /// </summary>
    public sealed class ProjectLibraries
        : LanguageLibraryCollection
    {
        /// <summary>
        /// Used as the sender of Changed. It is null when the instance comes from the data
        /// constructor.
        /// </summary>
        private readonly IProject _project;

        /// <summary>
        /// Raised when language library set changed.
        /// </summary>
        public new event ProjectEventHandler<LibrarySet<ILanguageLibrary>.EventArgs> Changed;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectLibraries"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectLibraries()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectLibraries"/> class.
        /// </summary>
        /// <param name="project">The project instance.</param>
        public ProjectLibraries(IProject project)
        {
            _project = project;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectLibraries"/> class.
        /// </summary>
        /// <param name="project">The project instance.</param>
        /// <param name="libraries">The <see cref="ILanguageLibrary"/> objects to initialize this instance with.</param>
        public ProjectLibraries(IProject project, IEnumerable<ILanguageLibrary> libraries)
            : base(libraries)
        {
            _project = project;
        }

        /// <summary>
        /// Raises the <see cref="LibrarySet{ILanguageLibrary}.EventArgs"/> event.
        /// </summary>
        /// <param name="args">The event arguments.</param>
        protected override void OnSetChanged(LibrarySet<ILanguageLibrary>.EventArgs args)
        {
            // The base change notification is forwarded to this class's Changed event, with the
            // owning project as the sender instead of the collection.
            Changed?.Invoke(_project, args);
        }
    }
}
