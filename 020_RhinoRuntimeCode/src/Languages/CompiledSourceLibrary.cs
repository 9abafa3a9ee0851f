/*
 * Same compile routing as CompiledLibrary, but for libraries defined by a source name or a wrapped
 * library. Build calls Compile directly, while TryBuild reports failure through TryCompile's
 * diagnosis instead of throwing.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages;

public abstract class CompiledSourceLibrary : LanguageSourceLibrary, ICompiledLanguageLibrary
{
  /// <summary>
  /// Public, unlike the other constructor, which also supplies a query spec and an existing
  /// library.
  /// </summary>
  public CompiledSourceLibrary(LanguageSpec spec, string name) : base(spec, name) { }

  protected CompiledSourceLibrary(LanguageSpec spec, LanguageSpec querySpec, ILanguageLibrary library)
    : base(spec, querySpec, library) { }

  public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
  {
    reference = default;

    if (TryCompile(context, out var compiled, out diagnosis))
    {
      reference = compiled;
      return true;
    }

    return false;
  }

  public override CompileReference Build(LibraryBuildContext context)
  {
    return Compile(context);
  }

  /// <summary>
  /// Override to change how failures are reported; TryBuild relies on this method rather than
  /// calling Compile itself.
  /// </summary>
  public virtual bool TryCompile(LibraryBuildContext context, out CompileReference compiled, out Diagnosis diagnosis)
  {
    return LanguageLibraryExtensions.TryCompile(this, context, out compiled, out diagnosis);
  }

  public abstract CompileReference Compile(LibraryBuildContext context);
  public abstract IEnumerable<CompileReference> GetReferences(LibraryBuildOptions options);
  public abstract IEnumerable<CompileSource> GetSources(LibraryBuildOptions options);
}
