using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Threading;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectLibrariesChangedEventArgs : 
    LibrarySet<ILanguageLibrary>.EventArgs
  {
    public ProjectLibrariesChangedEventArgs(
      Kinds changeKind, 
      ILanguageLibrary library
    ) : base(
      changeKind, 
      library
    )
    {
      
    }
  }

  /// <summary>
  /// Library set of a project that re-raises every base change through Changed.
  /// </summary>
  public class ProjectLibraries : LanguageLibrarySet<ILanguageLibrary>
  {
    public event ProjectLibrariesChangedEventHandler? Changed;
    
    [DataConstructor]
    public ProjectLibraries()
    {

    }

    public ProjectLibraries(IEnumerable<ILanguageLibrary> libraries) 
      : base(libraries)
    {
      
    }

    /// <summary>
    /// The libraries as a project file keeps them. A library keeps its own location (stored
    /// libraries name their site), so the set is copied as it is.
    /// </summary>
    public ProjectLibraries ToRelativeLibraries(Uri projectUri) => new ProjectLibraries(this);

    /// <summary>
    /// The libraries of a project file read back; see <see cref="ToRelativeLibraries"/>.
    /// </summary>
    public ProjectLibraries ToAbsoluteLibraries(Uri projectUri) => new ProjectLibraries(this);

    protected override void OnSetChanged(
      LibrarySet<ILanguageLibrary>.EventArgs args
    )
    {
      // Wraps the base kind and library in the project-specific args. Nothing is raised when no
      // handler is attached.
      Changed?.Invoke(this, new ProjectLibrariesChangedEventArgs(
        args.Kind, 
        args.Library
      ));
    }
    
  }
}
