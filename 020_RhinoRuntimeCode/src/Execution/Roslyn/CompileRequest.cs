using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.CodeAnalysis;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  /// <summary>
  /// What a Roslyn compiler builds into one in-memory assembly: the sources, the references and
  /// resources, the language version and the kind of build.
  /// </summary>
  public abstract class CompileRequest<TLangVersion>
  {
    protected CompileRequest(TLangVersion langVersion,
                             string assemblyName,
                             IEnumerable<CompileSource> sources,
                             IEnumerable<CompileReference> references,
                             IEnumerable<CompileResource> resources,
                             BuildKind kind,
                             bool allowOptimize)
    {
      if (string.IsNullOrWhiteSpace(assemblyName))
        throw new ArgumentNullException(nameof(assemblyName));

      LangVersion = langVersion;
      AssemblyName = assemblyName;
      Sources = sources?.ToArray() ?? Array.Empty<CompileSource>();
      References = references?.ToArray() ?? Array.Empty<CompileReference>();
      Resources = resources?.ToArray() ?? Array.Empty<CompileResource>();
      Kind = kind;
      AllowOptimize = allowOptimize;
    }

    public TLangVersion LangVersion { get; }
    public string AssemblyName { get; }
    public IEnumerable<CompileSource> Sources { get; }
    public IEnumerable<CompileReference> References { get; }
    public IEnumerable<CompileResource> Resources { get; }
    public BuildKind Kind { get; }
    public bool AllowOptimize { get; }

    /// <summary>
    /// The metadata references of the compilation. References that cannot be read (a missing
    /// file, say) are skipped; the compiler then reports the types it misses.
    /// </summary>
    public IEnumerable<MetadataReference> BuildMetaRefs()
    {
      var metaRefs = new List<MetadataReference>();
      foreach (var reference in References)
      {
        if (reference.TryCreateMetadataReference(out MetadataReference metaRef))
          metaRefs.Add(metaRef);
      }
      return metaRefs;
    }
  }
}
