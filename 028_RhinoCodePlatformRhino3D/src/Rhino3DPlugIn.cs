using Rhino.PlugIns;

namespace RhinoCodePlatform.Rhino3D
{
  /// <summary>
  /// The script runtime's plug-in in the host: loading it registers the host platform; the
  /// languages start with the first script (see Registrar).
  /// </summary>
  public sealed class Rhino3DPlugIn : PlugIn
  {
    public override PlugInLoadTime LoadTime => PlugInLoadTime.AtStartup;

    protected override LoadReturnCode OnLoad(ref string errorMessage)
    {
      Registrar.RegisterPlatform();
      return LoadReturnCode.Success;
    }
  }
}
