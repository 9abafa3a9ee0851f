using Rhino.PlugIns;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages.Python;
using Rhino.Runtime.Code.Languages.Roslyn;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// The plug-in a project builds: when the host loads it, it starts the script languages its
  /// commands run in.
  /// </summary>
  public abstract class ProjectPlugIn : PlugIn
  {
    protected override LoadReturnCode OnLoad(ref string errorMessage)
    {
      CSharpLanguage.Register(RhinoCode.Languages);
      VBLanguage.Register(RhinoCode.Languages);
      Python3Language.Register(RhinoCode.Languages);
      return LoadReturnCode.Success;
    }
  }
}
