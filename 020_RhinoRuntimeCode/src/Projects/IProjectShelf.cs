/*
 * Project library shelf at a ProjectPath that enumerates the paths and codes it holds.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects;

public interface IProjectShelf :
    ILibraryShelf<ProjectPath, ProjectCode>
{
    ProjectPath Path { get; }

    IEnumerable<ProjectPath> GetPaths();

    IEnumerable<ProjectCode> GetCodes();
}
