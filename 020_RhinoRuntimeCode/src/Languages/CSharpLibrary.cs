/*
 * Base for C# libraries stored at a URI. The constructor rejects specs outside the csharp family.
 * Compilation goes through the shared CompileCSharpLibrary path. The last compiled reference is
 * cached against the library and build context it was made for.
 */
using Rhino.Runtime.Code.Execution;
using System;
using System.Collections.Generic;
using System.Linq;
using Uri = System.Uri;

namespace Rhino.Runtime.Code.Languages;

public abstract class CSharpLibrary : CompiledLibrary
{
  /// <summary>
  /// Replaced as a whole after each compile, and Compile returns its cached object.
  /// </summary>
  protected LibraryCache<CompileReference> m_cache = LibraryCache<CompileReference>.Empty;

  public CSharpLibrary(LanguageSpec csharpSpec, Uri uri) : base(csharpSpec, LanguageSpec.CSharp, uri)
  {
    if (csharpSpec.Taxon.Family != "csharp")
      throw new LibraryException("Language spec must be of csharp family");
  }

  public override CompileReference Compile(LibraryBuildContext context)
  {
    // Recompiles only when the cache no longer matches this library and context; otherwise the
    // earlier reference is returned again.
    if (!m_cache.IsValid(this, context))
    {
      var reference = this.CompileCSharpLibrary(context);
      m_cache = new LibraryCache<CompileReference>(this, reference, context);
    }

    return m_cache.CachedObject;
  }

  public override IEnumerable<CompileReference> GetReferences(LibraryBuildOptions options)
  {
    // Yields package references first, then language runtime references, then platform references,
    // all for the options' target framework; the sequence is produced lazily.
    if (QueryPackages(options).TryGetReferences(options.TargetFramework, out var packageReferences))
      foreach (var reference in packageReferences)
        yield return reference;

    foreach (var reference in RhinoCode.Languages.GetRuntimeReferences(LanguageSpec, options.TargetFramework))

      yield return reference;

    foreach (var reference in RhinoCode.Platforms.GetReferences(options.TargetFramework))
      yield return reference;
  }

  public override IEnumerable<CompileSource> GetSources(LibraryBuildOptions options)
    => GetCodes().Select(c => new CompileSource(c));
}
