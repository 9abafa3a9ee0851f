using System;
using System.Collections.Generic;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Testing;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// The server of Rhino3D projects, which the host side completes: it knows the project files
  /// (*.rhproj, and the legacy *.rhc that is only read).
  /// </summary>
  public abstract class BaseRhino3DProjectServer : ProjectServer
  {
    public static StorageExtensionFilter RHProjStorageFilter { get; } = new StorageExtensionFilter("Rhino3D Project (*.rhproj)", "rhproj");

    public static StorageExtensionFilter RHCStorageFilter { get; } = new StorageExtensionFilter("RhinoScriptCompiler Project (*.rhc)", true, "rhc");

    public static ProjectServerIdentity Identity { get; } = new ProjectServerIdentity("Rhino3D Projects", "mcneel.rhino3d.projects");

    public override ProjectServerIdentity Id => Identity;

    public override IEnumerable<IStorageFilter> StorageFilters => new IStorageFilter[] { RHProjStorageFilter, RHCStorageFilter };

    public override IProject CreateProject() => new Rhino3DProject();

    /// <summary>
    /// Project scripts take no arguments from the server: a command gets its inputs from the host
    /// when it runs.
    /// </summary>
    public override IEnumerable<Param> GetArguments(LanguageSpec spec) => Array.Empty<Param>();

    public override IEnumerable<Param> GetArguments(IProject project, Code code) => Array.Empty<Param>();

    public override bool TryPrepareContext(LanguageSpec spec, RunContext context) => true;

    public override bool TryPrepareContext(IProject project, Code code, RunContext context) => project is Rhino3DProject;

    public override bool TryPrepareContext(IStoredTestsLibrary tests, StoredTest test, RunContext context) => false;
  }
}
