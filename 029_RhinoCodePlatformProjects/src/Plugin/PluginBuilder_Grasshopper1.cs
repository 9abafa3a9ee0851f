using System.Linq;
using Rhino.Runtime.Code.Projects;
using RhinoCodePlatform.Projects.Exceptions;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Builds the Grasshopper 1 plug-in (*.gha) of a project's component scripts.
  /// </summary>
  public class PluginBuilder_Grasshopper1
  {
    protected readonly BuildInfo m_buildInfo;

    public PluginBuilder_Grasshopper1(BuildInfo buildInfo) => m_buildInfo = buildInfo;

    public void Build(PluginSolution solution, out BuildFile gha)
    {
      gha = null;
      if (!m_buildInfo.Project.GetComponentScripts().Any())
        throw new NoPluginContentException("The project has no components");

      // Script components are made by the node editor's component kernel, which this build
      // does not hold yet.
      throw new ProjectBuildException("Grasshopper components can not be built: the node editor's script components are not available");
    }
  }
}
