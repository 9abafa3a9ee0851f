using Rhino.Runtime.Code.Projects;

namespace RhinoCodePlatform.Projects.Exceptions
{
  /// <summary>
  /// A plug-in has nothing to build: the project holds no script of its kind.
  /// </summary>
  public class NoPluginContentException : ProjectBuildException
  {
    public NoPluginContentException(string message) : base(message) { }
  }
}
