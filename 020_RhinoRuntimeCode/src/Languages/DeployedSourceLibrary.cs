/*
 * Source-based library whose build step is a deployment supplied by subclasses through Deploy.
 * Build calls Deploy directly and lets its exceptions surface. TryBuild goes through TryDeploy,
 * which catches those exceptions, logs them and turns them into a diagnosis.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages;

public abstract class DeployedSourceLibrary : LanguageSourceLibrary, IDeployedLanguageLibrary
{
  protected DeployedSourceLibrary(LanguageSpec spec, string name) : base(spec, name) { }

  protected DeployedSourceLibrary(LanguageSpec spec, string name, ICodePackageSpecifier packageSpecifier)
    : base(spec, name, packageSpecifier) { }

  protected DeployedSourceLibrary(LanguageSpec spec, LanguageSpec querySpec, ILanguageLibrary library)
    : base(spec, querySpec, library) { }

  protected DeployedSourceLibrary(LanguageSpec spec, LanguageSpec querySpec, ILanguageLibrary library, ICodePackageSpecifier packageSpecifier)
    : base(spec, querySpec, library, packageSpecifier) { }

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

  /// <summary>
  /// Any exception from Deploy is logged together with this library and reported as one RCODE_LIB03
  /// error carrying the exception message; deployed stays null and false is returned. On success
  /// the diagnosis is null.
  /// </summary>
  public virtual bool TryDeploy(LibraryBuildContext context, out CompileReference deployed, out Diagnosis diagnosis)
  {
    var diagnostics = new List<Diagnostic>();

    deployed = null;
    diagnosis = null;
    try
    {
      deployed = Deploy(context);
      return true;
    }
    catch (Exception e)
    {
      RhinoCode.Logger.Error($"Error deploying library {this} | {e}");
      diagnostics.Add(new Diagnostic("RCODE_LIB03", DiagnosticSeverity.Error, e.Message));
    }

    diagnosis = new Diagnosis(diagnostics);
    return false;
  }

  /// <summary>
  /// Returns the reference to the deployed output; throwing is how failure reaches TryDeploy.
  /// </summary>
  public abstract CompileReference Deploy(LibraryBuildContext context);
}
