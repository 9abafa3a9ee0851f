using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project resource collection.
    /// </summary>
    public sealed class ProjectResources
        : LibraryResourceSet<ProjectResource>
    {
        /// <summary>
        /// Sender for Changed. It is null when the instance comes from the data constructor.
        /// </summary>
        private readonly IProject _project;

        /// <summary>
        /// Raised when set changed
        /// </summary>
        public new event ProjectEventHandler<LibraryResourceSet<ProjectResource>.EventArgs> Changed;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResources"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectResources()
        { }


        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResources"/> class.
        /// </summary>
        /// <param name="project">The <see cref="IProject"/> instance.</param>
        public ProjectResources(IProject project)
        {
            _project = project;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResources"/> class.
        /// </summary>
        /// <param name="project">The <see cref="IProject"/> instance.</param>
        /// <param name="resources">The <see cref="ProjectResource"/> objects to initialize this instance with.</param>
        public ProjectResources(IProject project, IEnumerable<ProjectResource> resources)
            : base(resources)
        {
            _project = project;
        }

        /// <summary>
        /// Creates a new instance of the <see cref="ProjectResource"/> class.
        /// </summary>
        /// <param name="resourceUri">The resource URI</param>
        /// <returns>The created instance of the <see cref="ProjectResource"/> class.</returns>
        protected override ProjectResource Create(Uri resourceUri)
        {
            // Used by the base set to turn a bare URI into a ProjectResource item.
            return new ProjectResource(resourceUri);
        }

        /// <summary>
        /// Raises the <see cref="LibraryResourceSet{ProjectResource}.EventArgs"/> event.
        /// </summary>
        /// <param name="args">The event arguments.</param>
        protected override void OnSetChanged(LibraryResourceSet<ProjectResource>.EventArgs args)
        {
            // A set with no owning project raises nothing, because handlers expect a project as
            // the sender.
            if (_project == null)
            {
                return;
            }

            Changed?.Invoke(_project, args);
        }
    }
}
