/*
 * Compile request for Visual Basic. Like its C# counterpart, it takes the build kind and target
 * framework from BuildOptions. Unlike it, symbols keep their guard values, because VB conditional
 * constants carry a value, and there is no unsafe-code switch. The shorter constructor fixes the
 * language version at VB 16.9.
 */
using System.Collections.Generic;
using System.Linq;

using Microsoft.CodeAnalysis.VisualBasic;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  public sealed class VBCompileRequest : CompileRequest<LanguageVersion>
  {
    public ICollection<KeyValuePair<string, object>> Defines { get; set; }

    public TargetFramework TargetFramework { get; }

    public VBCompileRequest(BuildOptions buildOptions, string assemblyName, IEnumerable<CompileSource> sources, IEnumerable<CompileReference> references = null, IEnumerable<CompileResource> resources = null, bool allowOptimize = true)
      : base(LanguageVersion.VisualBasic16_9, assemblyName, sources, references, resources, buildOptions.BuildKind, allowOptimize)
    {
      // Pairs are compared by both identifier and value, so two guards with the same name but
      // different values both stay in the set.
      Defines = new HashSet<KeyValuePair<string, object>>(buildOptions.CompileGuards.Select(g => new KeyValuePair<string, object>(g.Identifier, g.Value)));
      TargetFramework = buildOptions.TargetFramework;
    }

    public VBCompileRequest(BuildOptions buildOptions, LanguageVersion langVersion, string assemblyName, IEnumerable<CompileSource> sources, IEnumerable<CompileReference> references = null, IEnumerable<CompileResource> resources = null, bool allowOptimize = true)
      : base(langVersion, assemblyName, sources, references, resources, buildOptions.BuildKind, allowOptimize)
    {
      Defines = new HashSet<KeyValuePair<string, object>>(buildOptions.CompileGuards.Select(g => new KeyValuePair<string, object>(g.Identifier, g.Value)));
      TargetFramework = buildOptions.TargetFramework;
    }
  }
}
