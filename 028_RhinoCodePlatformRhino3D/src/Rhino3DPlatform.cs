/*
 * Describes the Rhino host to the script runtime. Its identity carries the version of the loaded
 * RhinoApp assembly, and scripts compile against that assembly with host compile symbols. Script
 * output goes to the command line. It provides no active document, packages, reference filters,
 * converters or debugger view, and pausing and resuming do nothing.
 */
using System;
using System.Collections.Generic;

using Rhino;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Storage;

namespace RhinoCodePlatform.Rhino3D
{
  /// <summary>
  /// The host as the script runtime sees it: scripts compile against the host's API (with the
  /// RHINO guards) and write to its command line.
  /// </summary>
  public sealed class Rhino3DPlatform : Platform
  {
    /// <summary>
    /// Built once, when the type is initialised, from the version of the RhinoApp assembly that is
    /// loaded at that time.
    /// </summary>
    public static PlatformIdentity Identity { get; } =
      new PlatformIdentity("Rhino3D", "rhino3d", "Rhino 3D modeling host", "mcneel", "mcneel.rhino3d.rhino", HostVersion);

    /// <summary>
    /// The version of the host's API the scripts run against.
    /// </summary>
    static Version HostVersion => typeof(RhinoApp).Assembly.GetName().Version;

    public override PlatformIdentity Id => Identity;

    public override IPlatformDocument ActiveDocument => null;

    public override bool TryGetPackage(PackageSpec pkgSpec, out PlatformPackage package)
    {
      package = null;
      // No package is ever found for a spec, whatever it asks for.
      return false;
    }

    public override IEnumerable<PlatformPackage> GetPackages() => Array.Empty<PlatformPackage>();

    public override IEnumerable<CompileGuard> GetCompileGuards(TargetFramework framework, BuildKind buildKind)
    {
      yield return new CompileGuard("RHINO");
      // The guard name uses only the major version: an API assembly of version 8.x gives RHINO8,
      // so scripts can test it with #if. Debug builds also get DEBUG.
      yield return new CompileGuard($"RHINO{HostVersion.Major}");
      if (buildKind == BuildKind.Debug)
        yield return new CompileGuard("DEBUG");
    }

    public override IEnumerable<CompileReference> GetReferences(TargetFramework framework)
    {
      // The only compile reference is the host API assembly, and GetEditorLibraries below offers
      // the same assembly to the editor.
      yield return CompileReference.FromAssembly(typeof(RhinoApp).Assembly);
    }

    public override IEnumerable<IStorageExtensionFilter> GetReferenceFilters() => Array.Empty<IStorageExtensionFilter>();

    public override IEnumerable<EditorLibrary> GetEditorLibraries()
    {
      yield return EditorLibrary.FromAssembly(typeof(RhinoApp).Assembly);
    }

    public override IEnumerable<IParamValueConverter> GetConverters() => Array.Empty<IParamValueConverter>();

    /// <summary>
    /// The host has no debugger view.
    /// </summary>
    public override IDebugControls CreateDebugControls() => null;

    public override void Write(string text) => RhinoApp.Write(text);

    /// <summary>
    /// Error text goes through WriteLine, so each error ends its own line, while Write passes
    /// ordinary output through unchanged.
    /// </summary>
    public override void WriteError(string text) => RhinoApp.WriteLine(text);

    public override void Pause(PauseContext context) { }

    public override void Resume() { }
  }
}
