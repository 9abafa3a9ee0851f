using Rhino.Runtime.Code.Projects;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// The name, version and publisher of a Rhino3D project's plug-in.
  /// </summary>
  public class Rhino3DProjectIdentity : ProjectIdentity
  {
    public Rhino3DProjectIdentity() { }

    public Rhino3DProjectIdentity(Rhino3DProjectIdentity identity) : base(identity) { }
  }
}
