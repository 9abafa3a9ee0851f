using System;
using Mono.Cecil;

namespace Rhino.Runtime.Code.Environments
{
  public static class EnvironExtensions
  {
    public const string LIBRARY_FILE_EXTENSION = "dll";

    public static bool IsLibraryFile(this string path)
    {
      // Files ending in "dll" are accepted on every platform before the platform-specific check
      // runs.
      if (path.EndsWith(LIBRARY_FILE_EXTENSION, StringComparison.InvariantCultureIgnoreCase))
        return true;

      //NOTE: As we expand to more platform that support native libraries
      //      we'll have to adjust this code to look for more libraries.
      return RhinoCode.Platforms.IsLibraryFile(path);
    }

    /// <summary>
    /// Tests a file path to see if it's a managed assembly
    /// using a resolver for already loaded assemblies.
    /// </summary>
    /// <param name="path">Path to a file.</param>
    /// <param name="fullname">The full name of the managed assembly, or null.</param>
    /// <param name="version">The version of the managed assembly, or null.</param>
    /// <returns>True if managed assembly.</returns>
    public static bool IsManagedAssembly(this string path, out string fullname, out Version version)
    {
      fullname = null;
      version = null;

      if(TryReadModule(path, out var module))
      {
        // Capture details like full name and version.
        fullname = module.Assembly.Name.FullName;
        version = module.Assembly.Name.Version;
        // The module is only needed for its name and version, so it is disposed here and not held
        // open.
        module.Dispose();
        return true;
      }

      return false;
    }

    /// <summary>
    /// On success the caller owns the returned module and must dispose it. On failure the module is
    /// null.
    /// </summary>
    public static bool IsManagedAssembly(this string path, out ModuleDefinition module)
    {
      return TryReadModule(path, out module);
    }


    private static bool TryReadModule(string path, out ModuleDefinition module)
    {
      module = null;

      try
      {
        // Disposing the resolver also disposes every assembly it resolved while the module was
        // being read.
        using (var resolver = new LoadedAssemblyResolver())
        {
          var parameters = new ReaderParameters()
          {
            ReadSymbols = false,
            ReadingMode = ReadingMode.Deferred,
            AssemblyResolver = resolver
          };

          module = ModuleDefinition.ReadModule(path, parameters);
          return true;
        }
      }
      catch (BadImageFormatException) { return false; }
      catch { return false; }
    }
  }
}
