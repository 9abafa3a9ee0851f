// Stand-in for the host's assembly resolver: assemblies a plug-in references are looked for in the folders and files added here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace Rhino.Runtime
{
  public static class AssemblyResolver
  {
    static readonly List<string> s_folders = new List<string>();
    static readonly List<string> s_files = new List<string>();
    static bool s_hooked;

    /// <summary>Adds a folder whose assemblies can satisfy references that fail to load.</summary>
    public static void AddSearchFolder(string folder)
    {
      if (string.IsNullOrEmpty(folder)) return;
      lock (s_folders) { if (!s_folders.Contains(folder)) s_folders.Add(folder); }
      Hook();
    }
    /// <summary>Adds one assembly file that can satisfy references that fail to load.</summary>
    public static void AddSearchFile(string file)
    {
      if (string.IsNullOrEmpty(file)) return;
      lock (s_folders) { if (!s_files.Contains(file)) s_files.Add(file); }
      Hook();
    }

    static void Hook()
    {
      if (s_hooked) return;
      s_hooked = true;
      AppDomain.CurrentDomain.AssemblyResolve += Resolve;
    }

    static Assembly Resolve(object sender, ResolveEventArgs args)
    {
      var name = new AssemblyName(args.Name).Name;
      lock (s_folders)
      {
        foreach (var file in s_files)
          if (string.Equals(Path.GetFileNameWithoutExtension(file), name, StringComparison.OrdinalIgnoreCase) && File.Exists(file))
            return Assembly.LoadFrom(file);
        foreach (var folder in s_folders)
        {
          var candidate = Path.Combine(folder, name + ".dll");
          if (File.Exists(candidate)) return Assembly.LoadFrom(candidate);
        }
      }
      return null;
    }
  }
}
