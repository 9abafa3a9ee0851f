using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Represents a library collection for a project.
    /// </summary>
    public abstract class LanguageLibraryCollection
        : LibrarySet<ILanguageLibrary>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageLibraryCollection"/> class.
        /// </summary>
        [DataConstructor]
        protected LanguageLibraryCollection()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageLibraryCollection"/> class.
        /// </summary>
        /// <param name="libraries">The <see cref="ILanguageLibrary"/> objects to initialize this instance with.</param>
        protected LanguageLibraryCollection(IEnumerable<ILanguageLibrary> libraries)
            : base(libraries)
        { }

        /// <summary>
        /// Finds the first library instance by name.
        /// </summary>
        /// <param name="name">The library name.</param>
        /// <returns>The first <see cref="ILibrary"/> that matches the specified name; otherwise, null if not library was found.</returns>
        public ILibrary Find(string name)
        {
            // Names are compared with ordinal, case-sensitive equality. Null is returned when
            // nothing matches.
            return m_libraries.Where(l => l.Name == name).FirstOrDefault();
        }

        /// <summary>
        /// Tries to build all libraries from this set.
        /// </summary>
        /// <param name="options">The build options to be passed on to the language compiler</param>
        /// <param name="references">At return, a set of references returned by the build compiler; otherwise, null.</param>
        /// <param name="diagnostics">At return, a set of diagnostics set by the build compiler; otherwise, null.</param>
        /// <returns>True if operation succeed; otherwise, false.</returns>
        public bool TryBuild(BuildOptions options, out IEnumerable<CompileReference> references, out DiagnosticSet diagnostics)
        {
            // Both outputs start as null.
            references = null;
            diagnostics = null;

            var compileRefs = new List<CompileReference>();
            var compileDiags = new List<Diagnostic>();
            var success = true;

            // Every library is attempted even after one fails. The result is false if any library
            // failed and true when the set is empty.
            foreach (var library in m_libraries)
            {
                if (library.TryBuild(options, out CompileReference output, out DiagnosticSet diags))
                {
                    compileRefs.Add(output);
                    continue;
                }

                compileDiags.AddRange(diags);
                success = false;
            }
            diagnostics = new DiagnosticSet(compileDiags);

            references = success ? compileRefs : null;
            return success;
        }

        /// <summary>
        /// Builds all libraries from this set.
        /// </summary>
        /// <param name="options">The build options to be passed on to the language compiler</param>
        /// <returns>If build succeed, then a set of references; otherwise, null.</returns>
        public IEnumerable<CompileReference> Build(BuildOptions options)
        {
            // The build is lazy: no library is built until the result is enumerated, and
            // enumerating it twice builds everything twice.
            foreach (var library in m_libraries)
            {
                yield return library.Build(options);
            }
        }
    }
}
