/*
 * C# member of the source-library hierarchy, built either from a name or around an existing
 * library. Like the stored C# library, it checks the spec family, compiles through
 * CompileCSharpLibrary and caches the result per build context.
 */
using Rhino.Runtime.Code.Execution;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Languages;

public abstract class CSharpSourceLibrary : CompiledSourceLibrary
{
  /// <summary>
  /// Holds the last compiled reference together with the library and context it was built for;
  /// Compile swaps in a new cache after every rebuild.
  /// </summary>
  protected LibraryCache<CompileReference> m_cache = LibraryCache<CompileReference>.Empty;
  public CSharpSourceLibrary(LanguageSpec csharpSpec, string name) : base(csharpSpec, name)
  {
    if (csharpSpec.Taxon.Family != "csharp")
      throw new LibraryException("Language spec must be of csharp family");
  }

  /// <summary>
  /// Wraps an existing library and passes LanguageSpec.CSharp as the query spec, whichever
  /// csharp-family spec is given.
  /// </summary>
  public CSharpSourceLibrary(LanguageSpec csharpSpec, ILanguageLibrary library) : base(csharpSpec, LanguageSpec.CSharp, library)
  {
    if (csharpSpec.Taxon.Family != "csharp")
      throw new LibraryException("Language spec must be of csharp family");
  }

  public override CompileReference Compile(LibraryBuildContext context)
  {
    if (!m_cache.IsValid(this, context))
    {
      var reference = this.CompileCSharpLibrary(context);
      m_cache = new LibraryCache<CompileReference>(this, reference, context);
    }

    return m_cache.CachedObject;
  }

  public override IEnumerable<CompileReference> GetReferences(LibraryBuildOptions options)
  {
    // When the package query yields nothing for the target framework, only runtime and platform
    // references are produced.
    if (QueryPackages(options).TryGetReferences(options.TargetFramework, out var packageReferences))
      foreach (var reference in packageReferences)
        yield return reference;

    foreach (var reference in RhinoCode.Languages.GetRuntimeReferences(LanguageSpec, options.TargetFramework))

      yield return reference;

    foreach (var reference in RhinoCode.Platforms.GetReferences(options.TargetFramework))
      yield return reference;
  }

  /// <summary>
  /// One compile source per code item of the library, in GetCodes order.
  /// </summary>
  public override IEnumerable<CompileSource> GetSources(LibraryBuildOptions options)
    => GetCodes().Select(c => new CompileSource(c));
}
