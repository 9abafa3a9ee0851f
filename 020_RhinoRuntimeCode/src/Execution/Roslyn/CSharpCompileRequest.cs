/*
 * Compile request for C# that adds preprocessor symbols, a target framework and an unsafe-code
 * switch to the base request. Both constructors read the build kind, symbols and framework from
 * BuildOptions, and the shorter one fixes the language version at C# 9.
 */
using System.Collections.Generic;
using System.Linq;

using Microsoft.CodeAnalysis.CSharp;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  public class CSharpCompileRequest : CompileRequest<LanguageVersion>
  {
    public ICollection<string> Defines { get; set; }

    public TargetFramework TargetFramework { get; }

    /// <summary>
    /// The true initializer is always overwritten: both constructors assign the allowUnsafe
    /// argument, which defaults to false.
    /// </summary>
    public bool AllowUnsafe { get; } = true;

    public CSharpCompileRequest(BuildOptions buildOptions, string assemblyName, IEnumerable<CompileSource> sources, IEnumerable<CompileReference> references = null, IEnumerable<CompileResource> resources = null, bool allowOptimize = true, bool allowUnsafe = false)
      : base(LanguageVersion.CSharp9, assemblyName, sources, references, resources, buildOptions.BuildKind, allowOptimize)
    {
      AllowUnsafe = allowUnsafe;
      // Only guard identifiers are kept, and the set drops duplicates, so two guards with the same
      // name give a single symbol.
      Defines = new HashSet<string>(buildOptions.CompileGuards.Select(c => c.Identifier));
      TargetFramework = buildOptions.TargetFramework;
    }

    public CSharpCompileRequest(BuildOptions buildOptions, LanguageVersion langVersion, string assemblyName, IEnumerable<CompileSource> sources, IEnumerable<CompileReference> references = null, IEnumerable<CompileResource> resources = null, bool allowOptimize = true, bool allowUnsafe = false)
      : base(langVersion, assemblyName, sources, references, resources, buildOptions.BuildKind, allowOptimize)
    {
      AllowUnsafe = allowUnsafe;
      Defines = new HashSet<string>(buildOptions.CompileGuards.Select(c => c.Identifier));
      TargetFramework = buildOptions.TargetFramework;
    }
  }
}
