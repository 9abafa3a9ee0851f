using System;
using System.Reflection;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project resource especialization for external projects.
    /// </summary>
    public sealed class ProjectResource
        : LibraryResource
    {
        /// <summary>
        /// Gets a boolean value indicating whether the resource is an assembly file (.DLL or .EXE).
        /// </summary>
        public bool IsAssembly
        {
            get
            {
                // The decision rests only on the URI text, through AssemblySpecEntry; the file is
                // not opened here.
                return AssemblySpecEntry.IsAssemblyFile(Uri.ToString());
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResource"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectResource()
        { }


        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResource"/> class with the specified resource URI.
        /// </summary>
        /// <param name="resourceUri">A URI associated to this resource.</param>        
        public ProjectResource(Uri resourceUri)
            : base(resourceUri)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResource"/> class with the specified resource path.
        /// </summary>
        /// <param name="resourcePath">A path associated to this resource.</param>
        public ProjectResource(string resourcePath)
            : this(new Uri(resourcePath))
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectResource"/> class with the specified resource.
        /// </summary>
        /// <param name="resource">The <see cref="ProjectResource"/> to extract the URI and settings from.</param>
        public ProjectResource(ProjectResource resource)
            : base(resource)
        {
        }


        /// <summary>
        /// Creates a relative resource from the current instance
        /// </summary>
        /// <param name="projectUri">The absolute URI of the resource's project.</param>
        /// <returns>If operation succeded, then a relative resource; otherwise, the current instance.</returns>
        public ProjectResource ToRelativeResource(Uri projectUri)
        {
            // When the project URI is not absolute, the same instance is returned rather than a
            // copy.
            ProjectResource result = this;
            if (projectUri.IsAbsoluteUri)
            {
                result = new ProjectResource(this);
                // Only an absolute resource located under the project's URI is rebased; any other
                // resource keeps its URI on the copy.
                if (Uri.IsAbsoluteUri && projectUri.IsBaseOf(result.Uri))
                {
                    result.Uri = projectUri.GetRelativeUri(result.Uri);
                }
            }

            return result;
        }

        /// <summary>
        /// Creates an absolute resource from the current instance.
        /// </summary>
        /// <param name="projectUri">The absolute URI of the resource's project.</param>
        /// <returns>If operation succeded, then an absolute resource; otherwise, the current instance.</returns>
        public ProjectResource ToAbsoluteResource(Uri projectUri)
        {
            ProjectResource result = this;
            // When the project URI is not absolute, the same instance is returned rather than a
            // copy.
            if (projectUri.IsAbsoluteUri)
            {
                result = new ProjectResource(this);
                if (!Uri.IsAbsoluteUri)
                {
                    result.Uri = new Uri(projectUri, Uri);
                }
            }

            return result;
        }

        /// <summary>
        /// Tries to load assembly associated to this resource
        /// </summary>
        /// <param name="assembly">At return, the assembly loaded by this resource; otherwise, null.</param>
        /// <returns>True if operation succeed; otherwise, false.</returns>
        public bool TryLoadAssembly(out Assembly assembly)
        {
            // A load is attempted only for local files that look like assemblies, so remote URIs
            // and other files return false at once.
            if (Uri.IsFile && IsAssembly)
            {
                // Any exception during the load is caught, and the method reports false with a
                // null assembly instead of throwing.
                try
                {
                    assembly = AssemblySpecEntry.LoadAssembly(Uri.ToPath());
                    return true;
                }
                catch
                { }
            }

            assembly = null;
            return false;
        }
    }
}
