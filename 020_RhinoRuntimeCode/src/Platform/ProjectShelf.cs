using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project code implementation.
    /// </summary>
    /// <typeparam name="TCode">The project code type for library code.</typeparam>
    public class ProjectShelf<TCode>
        : LibraryShelf<ProjectPath, TCode>, IProjectShelf
        where TCode : ProjectCode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectShelf{TCode}"/> class with the specified library path, paths and codes.
        /// </summary>
        /// <param name="path">The <see cref="ProjectPath"/> to initialize this instance with.</param>
        /// <param name="paths">A set of <see cref="ProjectPath"/>s to initialize this instance with.</param>
        /// <param name="codes">A set of <see cref="ProjectCode"/>s to initialize this instance with.</param>
        public ProjectShelf(ProjectPath path, IEnumerable<ProjectPath> paths, IEnumerable<TCode> codes)
            : base(path, paths, codes)
        {
        }

        /// <summary>
        /// The explicit interface members expose the typed shelf members to code that only knows
        /// IProjectShelf.
        /// </summary>
        ProjectPath IProjectShelf.Path
        {
            get
            {
                return Path;
            }
        }

        IEnumerable<ProjectPath> IProjectShelf.Paths
        {
            get
            {
                return Paths;
            }
        }

        /// <summary>
        /// IEnumerable covariance lets the TCode sequence be returned as ProjectCode without
        /// copying.
        /// </summary>
        IEnumerable<ProjectCode> IProjectShelf.Codes
        {
            get
            {
                return Codes;
            }
        }
    }
}
