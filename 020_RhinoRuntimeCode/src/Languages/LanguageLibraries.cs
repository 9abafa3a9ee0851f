/*
 * Holds a set of language libraries, finds one by name, builds them into compile references, and
 * re-raises membership changes through its own event. TryBuild runs every library and gathers
 * references and diagnostics, while Build yields one reference per library lazily.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Serialization;
using System.Linq;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages
{
  public class LanguageLibraries : LibrarySet<ILanguageLibrary>
  {
    [DataConstructor]
    public LanguageLibraries() : base() { }
    public LanguageLibraries(IEnumerable<ILanguageLibrary> libraries) : base(libraries) { }

    public ILibrary Find(string name)
    {
      // Names are compared with exact, case-sensitive string equality; null comes back when no
      // library has the name, and with duplicates the first in set order wins.
      return m_libraries.Where(l => l.Name == name).FirstOrDefault();
    }

    public bool TryBuild(BuildOptions options, out IEnumerable<CompileReference> references, out DiagnosticSet diagnostics)
    {
      // Out parameters must be assigned on every path, so both start as null before the loop fills
      // the local lists.
      references = null; diagnostics = null;

      List<CompileReference> internalReferences = new List<CompileReference>();
      List<Diagnostic> internalDiagnostics = new List<Diagnostic>();
      bool result = true;

      // A failing library does not stop the loop; every library is tried so all diagnostics are
      // reported together.
      foreach (ILanguageLibrary library in m_libraries)
      {
        if (library.TryBuild(options, out CompileReference reference, out DiagnosticSet diag))
        {
          internalReferences.Add(reference);
        }
        else
        {
          internalDiagnostics.AddRange(diag);
          result = false;
        }
      }

      // References that built are still returned on failure, together with the gathered
      // diagnostics.
      references = internalReferences;
      // On success this is an empty set, not null.
      diagnostics = new DiagnosticSet(internalDiagnostics);
      return result;
    }

    /// <summary>
    /// Deferred iterator: no library builds until the result is enumerated, and each new
    /// enumeration builds them all again.
    /// </summary>
    public IEnumerable<CompileReference> Build(BuildOptions options)
    {
      foreach (ILanguageLibrary library in m_libraries)
      {
        yield return library.Build(options);
      }
    }

    /// <summary>
    /// Hides the inherited Changed event; each override below raises it after the base handling,
    /// passing the library and the kind of change.
    /// </summary>
    public new event LanguageLibrariesChangedHandler Changed;

    protected override void OnLibraryAdded(ILanguageLibrary library)
    {
      base.OnLibraryAdded(library);
      Changed?.Invoke(library, new LibrarySetEventArgs(LibrarySetEventArgs.Kinds.Added));
    }

    protected override void OnLibraryRemoved(ILanguageLibrary library)
    {
      base.OnLibraryRemoved(library);
      Changed?.Invoke(library, new LibrarySetEventArgs(LibrarySetEventArgs.Kinds.Removed));
    }

    protected override void OnLibraryChanged(ILanguageLibrary library)
    {
      base.OnLibraryChanged(library);
      Changed?.Invoke(library, new LibrarySetEventArgs(LibrarySetEventArgs.Kinds.Changed));
    }
  }
}
