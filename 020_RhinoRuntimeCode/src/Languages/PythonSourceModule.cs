/*
 * Deploys a python source library by writing source texts as files under a staging folder, and
 * returns a compile reference to that folder. Deploy first tries a per-instance cache, then an
 * existing stage for the context, and only then stages afresh and calls DeployLibraryPath for each
 * relative path. DeployLibraryPath names each file from its URI, its title, or its title plus an
 * extension from the latest registered python language. Every constructor throws a
 * LibraryException for non-python specs.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class PythonSourceModule : DeployedSourceLibrary
    {
        /// <summary>
        /// Starts empty and is replaced only after a new stage succeeds.
        /// </summary>
        protected LibraryCache<CompileReference> m_cache = LibraryCache<CompileReference>.Empty;

        public PythonSourceModule(LanguageSpec pythonSpec, string name) : base(pythonSpec, name)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }
        public PythonSourceModule(LanguageSpec pythonSpec, string name, ICodePackageSpecifier packageSpecifier)
            : base(pythonSpec, name, packageSpecifier)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }
        
        public PythonSourceModule(LanguageSpec pythonSpec, ILanguageLibrary library) : base(pythonSpec, LanguageSpec.Any, library)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }
        public PythonSourceModule(LanguageSpec pythonSpec, ILanguageLibrary library, ICodePackageSpecifier packageSpecifier) : base(pythonSpec, LanguageSpec.Any, library, packageSpecifier)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }

        public override CompileReference Deploy(LibraryBuildContext context)
        {
            // On a hit, the earlier CompileReference is returned and no files are rewritten.
            if (m_cache.IsValid(this, context)) //check cache validity
                return m_cache.CachedObject;

            // Reusing a stage that already exists for this context skips file writes and leaves
            // m_cache unchanged.
            if (RhinoCode.Stage.LanguageLibraries.TryFindStage(this, context, out CompileReference cr)) //check context staging
                return cr;

            if (RhinoCode.Stage.LanguageLibraries.TryStage(this, context, out string stageId, out string root))
            {
                // Files go under a subfolder named after the library, so root "S" and Name "m"
                // give "S/m".
                var target = Path.Combine(root.ToString(), Name); //get staging root + name
                foreach (var path in GetPaths())
                {
                    // Paths with absolute URIs are skipped, so only relative paths are copied into
                    // the stage.
                    if (!path.Uri.IsAbsoluteUri)
                        DeployLibraryPath(path, target);
                }
                // The reference points at the library's own folder, not the stage root.
                m_cache = new LibraryCache<CompileReference>(this, CompileReference.FromPath(target), context);
                return m_cache.CachedObject;
            }
            // Reached when staging fails, and nothing is cached, so the next call retries all
            // three steps.
            throw new LanguageException("Error staging library");
        }

        private void DeployLibraryPath(ILibraryPath libpath, string target)
        {
            string ext = string.Empty;
            // Each library path gets its own subfolder under the target, named by the path's
            // ToString.
            var dir = Path.Combine(target, libpath.ToString());
            dir.EnsureDirectory();
            foreach (var source in Traverse(libpath).GetCodes())
            {
                string name;
                // Naming order: the URI's name first, then a title that already has an extension,
                // then the title with a looked-up extension.
                if (source.Uri != null)
                    name = source.Uri.GetName();
                else
                {
                    if (Path.HasExtension(source.Title))
                        name = source.Title;
                    else
                    {
                        // The extension is looked up once, from the first storage filter of the
                        // latest registered python language, then reused. If nothing is found, ext stays
                        // empty, the name ends in "." (for example "util."), and the lookup is
                        // retried for the next source. With ext "x", "util" becomes "util.x".
                        if (string.IsNullOrEmpty(ext))
                        {
                            var lang = RhinoCode.Languages.QueryRegistered().QueryLatest(LanguageSpec);
                            if (lang != null)
                            {
                                var filter = StorageExtensionFilter.OfLanguage(lang).FirstOrDefault();
                                if (filter != null)
                                {
                                    ext = filter.Extensions.First();
                                    name = source.Title + "." + ext;
                                }
                                else
                                    name = source.Title + "." + ext;
                            }
                            else
                                name = source.Title + "." + ext;
                        }
                        else
                            name = source.Title + "." + ext;
                    }
                }
                // A file that already has this name is overwritten, so a later source with a
                // duplicate name replaces an earlier one.
                File.WriteAllText(Path.Combine(dir, name), source.Text);
            }
        }
    }
}
