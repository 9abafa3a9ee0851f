/*
 * Maps a library reference key to a file path, trying in order a file on disk, an assembly already
 * loaded in the current app domain, the platforms' file lookup, then the base resolver; the first
 * success wins.
 */
using Rhino.Runtime.Code.Environments;
using System;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Execution
{
  public class AssemblyPathResolver : PathResolver
  {
    public static AssemblyPathResolver Default { get; } = new AssemblyPathResolver();

    public static bool TryGetGetLoadedAssembly(string key, out string? value)
    {
      value = null;

      if (string.IsNullOrEmpty(key))
        return false;

      var name = Path.GetFileName(key);
      // Only the file name is matched, minus any .dll or .exe suffix, so a key such as lib/Foo.dll
      // matches the loaded assembly named Foo.
      if (name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || name.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
        name = Path.GetFileNameWithoutExtension(name);

      var assemblies = AppDomain.CurrentDomain.GetAssemblies();
      var loaded = assemblies.FirstOrDefault(a => a.GetName().Name == name);

      if(loaded != null)
      {
        // Dynamic assemblies have no file on disk, so a name match on one still fails.
        if(!loaded.IsDynamic && loaded.Location != null)
        {
          value = loaded.Location;
          return true;
        }
      }

      return false;
    }

    public static bool TryGetPlatformFile(string key, out string? value)
    {
      return RhinoCode.Platforms.TryGetFilePath(key, out value);
    }

    public override bool TryGet(string key, out string? value)
    {
      value = null;

      if (string.IsNullOrEmpty(key))
        return false;

      if (File.Exists(key))
      {
        value = new FileInfo(key).FullName;
        return true;
      }

      if (TryGetGetLoadedAssembly(key, out value))
        return true;

      if (TryGetPlatformFile(key, out value))
        return true;

      return base.TryGet(key, out value);
    }
  }
}
