/*
 * Holds build settings and cache entries for compiling language libraries. LibraryBuildOptions
 * adds an output path and makes sure the LIBRARY compile guard is among the guards a library build
 * reports. LibraryBuildContext adds a progress reporter and a package-restore switch on top of
 * those options, and can take the reporter and path resolver from a general BuildContext.
 * LibraryCache ties a built library object to the signature, target framework and build kind it
 * was built for. Its IsValid method tells whether that entry can be reused for a given library and
 * options.
 */
using System.Collections.Generic;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Storage;


namespace Rhino.Runtime.Code.Execution
{
    public class LibraryBuildContext : LibraryBuildOptions
    {
        public ProgressReporter ProgressReporter { get; set; }
        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool RestorePackages { get; set; } = true;

        public LibraryBuildContext(BuildKind buildKind = BuildKind.Run)
            : base(buildKind)
        {}
        public LibraryBuildContext(LibraryBuildOptions options)
            : base(options)
        {}
        /// <summary>
        /// The reporter and path resolver are copied here from the given context.
        /// </summary>
        public LibraryBuildContext(BuildContext context)
            : base(context)
        {
            this.ProgressReporter = context.ProgressReporter;
            this.PathResolver = context.PathResolver;
        }
        public LibraryBuildContext(TargetFramework framework, BuildKind buildKind = BuildKind.Run)
            : base(framework, buildKind)
        {}
        public LibraryBuildContext(TargetFramework framework, LibraryBuildOptions options)
            : base(framework, options)
        {}
        public LibraryBuildContext(TargetFramework framework, BuildContext context)
            : base(framework, context)
        {
            this.ProgressReporter = context.ProgressReporter;
            this.PathResolver = context.PathResolver;
        }
    }

    public class LibraryBuildOptions : BuildOptions
    {
        public static CompileGuard DEFINE_LIBRARY { get; } = new CompileGuard("LIBRARY");

        /// <summary>
        /// False for both a null and an empty path.
        /// </summary>
        public bool HasBuildPath { get { return !string.IsNullOrEmpty(BuildPath); } }
        public string BuildPath { get; set; } = string.Empty;

        public LibraryBuildOptions(BuildKind buildKind = BuildKind.Run)
            : base(buildKind)
        {}
        public LibraryBuildOptions(LibraryBuildOptions options)
            : base(options)
        {
            this.BuildPath = options.BuildPath;
        }
        /// <summary>
        /// Converting from plain build options adds the LIBRARY guard to the stored guard list.
        /// Copying from LibraryBuildOptions carries over BuildPath instead.
        /// </summary>
        public LibraryBuildOptions(BuildOptions options)
            : base(options)
        {
            this.CompileGuards.Add(DEFINE_LIBRARY);
        }
        public LibraryBuildOptions(TargetFramework framework, BuildKind buildKind = BuildKind.Run)
            : base(framework, buildKind)
        {}
        public LibraryBuildOptions(TargetFramework framework, LibraryBuildOptions options)
            : base(framework, options)
        {
            this.BuildPath = options.BuildPath;
        }
        public LibraryBuildOptions(TargetFramework framework, BuildOptions options)
            : base(framework, options)
        {
            this.CompileGuards.Add(DEFINE_LIBRARY);
        }

        /// <summary>
        /// Yields every base guard first and then LIBRARY, whichever constructor built the options.
        /// </summary>
        protected override IEnumerable<CompileGuard> GetCompileGuards()
        {
            foreach (CompileGuard guard in base.GetCompileGuards()) {
                yield return guard;
            }

            yield return DEFINE_LIBRARY;
        }
    }

    public class LibraryCache<TLibraryObject> : BuildCache<TLibraryObject>
    {
        /// <summary>
        /// Each read builds a new instance with an empty signature, a default object, build kind
        /// Run and framework NETCore(0, 0, -1).
        /// </summary>
        public static LibraryCache<TLibraryObject> Empty { get { return new LibraryCache<TLibraryObject>(); } }


        private LibraryCache()
            : base(string.Empty, default(TLibraryObject), TargetFramework.NETCore(0, 0, -1), BuildKind.Run)
        {
        }
        public LibraryCache(ILanguageLibrary library, TLibraryObject libObject, BuildOptions options)
            : base(library.Signature, libObject, options.TargetFramework, options.BuildKind)
        {
        }

        /// <summary>
        /// Both arguments are required. The checks run in the order kind, framework, signature and
        /// stop at the first mismatch.
        /// </summary>
        public virtual bool IsValid(ILanguageLibrary library, BuildOptions options)
        {
            if (library == null) throw new System.ArgumentNullException("library");
            if (options == null) throw new System.ArgumentNullException("options");

            return MatchesKind(options.BuildKind) &&
                   MatchesFramework(options.TargetFramework) &&
                   MatchesSignature(library.Signature);
        }
    }
}
