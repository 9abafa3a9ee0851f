/*
 * Routes the generic Build and TryBuild entry points of a stored library to the abstract Compile,
 * which subclasses implement from their sources and references. Build lets exceptions from Compile
 * propagate. TryBuild goes through TryCompile, which by default turns failures into a Diagnosis.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using System.Collections.Generic;
using Uri = System.Uri;

namespace Rhino.Runtime.Code.Languages;

public abstract class CompiledLibrary : LanguageStoredLibrary, ICompiledLanguageLibrary
{
  protected CompiledLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri uri) : base(spec, querySpec, uri) { }
  protected CompiledLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri uri, ICodePackageSpecifier packageSpecifier) : base(spec, querySpec, uri, packageSpecifier) { }

  public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
  {
    // Stays default (null) when compilation fails, so callers must check the return value before
    // using it.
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

  public virtual bool TryCompile(LibraryBuildContext context, out CompileReference compiled, out Diagnosis diagnosis)
  {
    // Wraps Compile: a CompileException's diagnosis is returned as-is, and any other exception
    // becomes an RCODE_LIB03 error.
    return LanguageLibraryExtensions.TryCompile(this, context, out compiled, out diagnosis);
  }

  public abstract CompileReference Compile(LibraryBuildContext context);
  public abstract IEnumerable<CompileReference> GetReferences(LibraryBuildOptions options);
  public abstract IEnumerable<CompileSource> GetSources(LibraryBuildOptions options);
}
