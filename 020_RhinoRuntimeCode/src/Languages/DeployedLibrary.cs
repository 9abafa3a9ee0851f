/*
 * Library whose output already exists on disk. Its reference is fixed at construction from the
 * base URI's normalized path, and building only hands that reference back. Nothing is compiled.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;
using Uri = System.Uri;

namespace Rhino.Runtime.Code.Languages;

public abstract class DeployedLibrary : LanguageStoredLibrary, IDeployedLanguageLibrary
{
  /// <summary>
  /// Computed once per instance; Build, Deploy and TryDeploy all return this same reference.
  /// </summary>
  protected readonly CompileReference m_reference;

  protected DeployedLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri baseUri) : base(spec, querySpec, baseUri)
  {
    m_reference = CompileReference.FromPath(baseUri.ToNormPath());
  }

  protected DeployedLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri baseUri, ICodePackageSpecifier packageSpecifier) : base(spec, querySpec, baseUri, packageSpecifier)
  {
    m_reference = CompileReference.FromPath(baseUri.ToNormPath());
  }

  public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
  {
    reference = default;

    if (TryDeploy(context, out var deployed, out diagnosis))
    {
      reference = deployed;
      return true;
    }

    return false;
  }

  public override CompileReference Build(LibraryBuildContext context)
  {
    return Deploy(context);
  }

  public virtual bool TryDeploy(LibraryBuildContext context, out CompileReference deployed, out Diagnosis diagnosis)
  {
    // No check is made on the path: success is returned with a null diagnosis.
    deployed = m_reference;
    diagnosis = null;
    return true;
  }

  public virtual CompileReference Deploy(LibraryBuildContext context)
  {
    return m_reference;
  }
}
