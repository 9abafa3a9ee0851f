using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Platform;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// A component of a built Grasshopper plug-in: the host's project server reads the project and
  /// the script the component carries, and the script gives the component its parameters and
  /// solves it.
  /// </summary>
  public abstract class ProjectComponent : GH_Component
  {
    readonly IGrasshopper1Script m_script;

    protected ProjectComponent(string name, string nickname, string description, string category, string subCategory,
                               Guid projectId, string projectData, string scriptData)
      : base(name, nickname, description, category, subCategory)
    {
      var server = RhinoCode.ProjectServers.OfType<BaseRhino3DProjectServer>().FirstOrDefault();
      if (server is null)
        return;

      var load = new InvokeContext();
      load.Inputs["projectAssembly"] = GetType().Assembly;
      load.Inputs["projectId"] = projectId;
      load.Inputs["projectData"] = projectData;
      if (!server.TryInvoke("plugins/v1/deserialize", load) || !load.Outputs.TryGet("project", out Rhino3DProject project))
        return;

      var context = new InvokeContext();
      context.Inputs["component"] = this;
      context.Inputs["project"] = project;
      context.Inputs["scriptData"] = scriptData;
      if (server.TryInvoke("plugins/v1/gh/deserialize", context))
        context.Outputs.TryGet("script", out m_script);
    }

    // The script registers the parameters once it is read.
    protected override void RegisterInputParams(GH_InputParamManager pManager) { }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager) { }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      if (m_script is null)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The script of this component could not be loaded");
        return;
      }

      try
      {
        m_script.Solve(this, DA);
      }
      catch (ExecuteException error)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, error.Message);
      }
    }
  }
}
