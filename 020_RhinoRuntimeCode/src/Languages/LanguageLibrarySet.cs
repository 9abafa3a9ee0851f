using System.Collections;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Extensions;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Holds language libraries that can be searched by name or by contained code and built together
  /// into compile references.
  /// </summary>
  public abstract class LanguageLibrarySet<TLibrary>
    : LibrarySet<ILanguageLibrary>
    where TLibrary : ILanguageLibrary
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="LanguageLibrarySet{TLibrary}"/> class.
    /// </summary>
    [DataConstructor]
    protected LanguageLibrarySet()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LanguageLibrarySet{TLibrary}"/> class.
    /// </summary>
    protected LanguageLibrarySet(IEnumerable<ILanguageLibrary> libraries)
      : base(libraries)
    {
    }

    public ILibrary Find(string name)
    {
      // Uses ordinal, case-sensitive equality and returns the first match, so with duplicate names
      // the earlier library wins; null when none matches.
      return m_libraries.FirstOrDefault(l => l.Name == name);
    }

    #region API ----------------------------------------------------------------------

    #region Code

    /// <summary>
    /// Checks to see if any library contains the given code, and returns it in an out parameter if so.
    /// </summary>
    public bool TryFindLibrary(ICode code, out ILanguageLibrary library)
    {
      // Assigned first so the out parameter is null whenever no library claims the code.
      library = null;
      foreach (var lib in m_libraries)
      {
        // Libraries are checked in set order and the search stops at the first one containing the
        // code.
        if (lib.ContainsCode(code))
        {
          library = lib;
          return true;
        }
      }

      return false;
    }
    #endregion

    #region Build

    /// <summary>
    /// Same as <see cref="ILanguageLibrary.TryBuild(LibraryBuildContext, out CompileReference, out Diagnosis)"/>.
    /// </summary>
    public bool TryBuild(LibraryBuildContext context, out IEnumerable<CompileReference> references, out Diagnosis diagnosis)
    {
      diagnosis = Diagnosis.Empty;

      var _references = new List<CompileReference>();
      var _diagnostics = new List<Diagnostic>();

      bool success = true;
      foreach (var lib in m_libraries)
      {
        // A failing library does not stop the loop, so every library is attempted and all failures
        // are gathered.
        if (lib.TryBuild(context, out var reference, out var _diagnosis))
          _references.Add(reference);
        else
        {
          _diagnostics.AddRange(_diagnosis);
          success = false;
        }
      }

      // Holds only references from libraries that built, so it can be non-empty even when the
      // result is false.
      references = _references;
      if (!success)
        diagnosis = new Diagnosis(_diagnostics);
      return success;
    }

    /// <summary>
    /// Same as <see cref="ILanguageLibrary.Build(LibraryBuildContext)"/>.
    /// </summary>
    public IEnumerable<CompileReference> Build(LibraryBuildContext context)
    {
      // Lazy: nothing is built until enumerated, and each enumeration builds every library again.
      foreach (var lib in m_libraries)
        yield return lib.Build(context);
    }
    #endregion
    #endregion
  }
}
