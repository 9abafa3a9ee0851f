using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;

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
  }
}
