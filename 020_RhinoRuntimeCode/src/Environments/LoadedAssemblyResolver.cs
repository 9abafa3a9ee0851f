/*
 * Resolves assembly references for Mono.Cecil reads by finding an assembly with the same simple
 * name already loaded in the current AppDomain and reading it from its file. Definitions are
 * cached by requested full name, and Dispose disposes and clears them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mono.Cecil;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// When testing an assembly for managed,
  /// we need to find and resolve any assembly
  /// that may have already been loaded.
  /// </summary>
  public class LoadedAssemblyResolver : IAssemblyResolver, IDisposable
  {
    protected readonly ReaderParameters m_params;
    protected readonly IDictionary<string, AssemblyDefinition> m_cache = new Dictionary<string, AssemblyDefinition>();


    public LoadedAssemblyResolver()
    {
      // Pointing these parameters back at this resolver makes the references of resolved
      // assemblies resolve through it too.
      m_params = new ReaderParameters()
      {
        AssemblyResolver = this
      };
    }

    //Resolve
    public AssemblyDefinition Resolve(AssemblyNameReference name)
    {
      return Resolve(name, m_params);
    }

    public AssemblyDefinition Resolve(AssemblyNameReference name, ReaderParameters parameters)
    {
      if (m_cache.TryGetValue(name.FullName, out var asm))
        return asm;

      var base_asm = AppDomain.CurrentDomain
                        .GetAssemblies()
                        .FirstOrDefault(a => a.GetName().Name == name.Name);

      if (base_asm != null && !string.IsNullOrEmpty(base_asm.Location))
      {
        asm = AssemblyDefinition.ReadAssembly(base_asm.Location, parameters);
        m_cache[name.FullName] = asm;
        return asm;
      }

      throw new AssemblyResolutionException(name);
    }

    public void Dispose()
    {
      foreach(var asm in m_cache.Values)
        asm.Dispose();

      m_cache.Clear();
    }
  }
}
