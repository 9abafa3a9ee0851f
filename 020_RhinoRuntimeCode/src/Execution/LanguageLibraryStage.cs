/*
 * Maps language libraries to cache directories and checks them for staged output. A directory name
 * is built from an id derived from the library signature, followed by dot-separated runtime and
 * build-kind names when those are set. For an id X, runtime name R and kind name K, the name is
 * "X.R.K". The directory sits under the context's build path, or the shared "libs" folder when
 * there is none. Deployed libraries are found as a folder named after the library, and compiled
 * ones as a "<Name>.dll" file.
 */
using System;
using System.IO;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Storage.Local;

namespace Rhino.Runtime.Code.Execution
{
    internal static class LanguageLibraryStage
    {
        const char SPLITTER = '.';

        static readonly string s_libspath;

        static LanguageLibraryStage()
        {
            // Runs once, on first use of the type, so the default root exists before any path is
            // built.
            s_libspath = Path.Combine(RhinoCode.Directory, "libs");
            s_libspath.EnsureDirectory();
        }

        public static bool TryFindStage(IDeployedLanguageLibrary library, TargetRuntime runtime, BuildContext context, out PathReference reference)
        {
            reference = null;
            if (TryGetStage(library, runtime, context, out var id, out var cachePath))
            {
                var path = Path.Combine(cachePath, library.Name);
                if (Directory.Exists(path))
                {
                    reference = new PathReference(path);
                    return true;
                }
            }

            return false;
        }

        public static bool TryFindStage(ICompiledLanguageLibrary library, TargetRuntime runtime, BuildContext context, out CompileReference reference)
        {
            reference = null;
            if (TryGetStage(library, runtime, context, out var id, out var cachePath))
            {
                var path = Path.Combine(cachePath, library.Name + ".dll");
                if (File.Exists(path))
                {
                    reference = CompileReference.FromCompiledLanguageLibrary(library, path);
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Only computes the id and cache path and always returns true. It creates no directory and
        /// writes no files.
        /// </summary>
        public static bool TryStage(ILanguageLibrary library, TargetRuntime runtime, BuildContext context, out string id, out string cachePath)
        {
            id = RhinoCode.Stage.CreateUniqueId(library.Signature);
            cachePath = GetCachePath(id, runtime, context);

            return true;
        }

        public static bool TryUnStage(ILanguageLibrary library, TargetRuntime runtime, BuildContext context)
        {
            var cachePath = GetCachePath(RhinoCode.Stage.CreateUniqueId(library.Signature), runtime, context);
            // A missing directory returns false without logging.
            if (Directory.Exists(cachePath))
            {
                try
                {
                    // Deletes recursively. A failure is logged and the method returns false
                    // instead of throwing.
                    Directory.Delete(cachePath, true);
                    return true;
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error unstaging library {library} | {e}");
                }
            }

            return false;
        }

        private static bool TryGetStage(ILanguageLibrary library, TargetRuntime runtime, BuildContext context, out string id, out string cachePath)
        {
            id = RhinoCode.Stage.CreateUniqueId(library.Signature);
            cachePath = GetCachePath(id, runtime, context);
            if (Directory.Exists(cachePath))
                return true;

            return false;
        }

        private static string GetCachePath(string id, TargetRuntime runtime, BuildContext context)
        {
            var dir = id;
            // NotSet values add no suffix, so a context without a runtime or build kind shares the
            // bare id directory.
            if (runtime != TargetRuntime.NotSet)
                dir += $"{SPLITTER}{runtime.GetValueName()}";
            if (context.BuildKind != BuildKind.NotSet)
                dir += $"{SPLITTER}{context.BuildKind.GetValueName()}";
            // Returns the full path, so relative build paths are resolved against the current
            // directory.
            return Path.GetFullPath(Path.Combine(context.HasBuildPath ? context.BuildPath : s_libspath, dir));
        }
    }
}
