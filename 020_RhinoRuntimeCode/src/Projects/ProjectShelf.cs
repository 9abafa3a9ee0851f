/*
 * Generic shelf over typed project paths and codes that also presents itself through IProjectShelf
 * and ILibraryShelf<ProjectPath, ProjectCode>. Each explicit interface member forwards to the
 * inherited Path, GetCodes or GetPaths. This works because TPath and TCode must derive from
 * ProjectPath and ProjectCode.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectShelf<TCode, TPath> : 
    LibraryShelf<TPath, TCode>, IProjectShelf
    where TCode : ProjectCode
    where TPath : ProjectPath
  {
    public ProjectShelf(
      TPath path,
      IEnumerable<TPath> paths,
      IEnumerable<TCode> codes
    ) : base(
      path, 
      paths, 
      codes
    )
    {
    }

    ProjectPath IProjectShelf.Path => Path;
    
    ProjectPath ILibraryShelf<ProjectPath, ProjectCode>.Path => Path;

    IEnumerable<ProjectCode> IProjectShelf.GetCodes()
    {
      return GetCodes();
    }

    IEnumerable<ProjectCode> ILibraryShelf<ProjectPath, ProjectCode>.GetCodes()
    {
      return GetCodes();
    }

    IEnumerable<ProjectPath> IProjectShelf.GetPaths()
    {
      return GetPaths();
    }

    IEnumerable<ProjectPath> ILibraryShelf<ProjectPath, ProjectCode>.GetPaths()
    {
      return GetPaths();
    }
  }
}
