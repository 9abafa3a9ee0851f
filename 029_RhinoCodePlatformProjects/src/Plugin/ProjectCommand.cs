/*
 * Runs a command of a built plug-in through the first registered Rhino3D project server. On its
 * first run the command asks the server to deserialize the project it carries and caches the
 * result; every run then passes the command, that project, the document and the run mode to the
 * server's run entry.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Result = Rhino.Commands.Result;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Platform;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// A command of a built plug-in: the host's project server reads the project the command
  /// carries and runs the command's script.
  /// </summary>
  public abstract class ProjectCommand : Command
  {
    readonly string m_name;
    readonly Guid m_projectId;
    readonly string m_projectData;
    readonly Guid m_commandId;
    Rhino3DProject m_project;

    protected ProjectCommand(string name, Guid projectId, string projectData, Guid commandId)
    {
      m_name = name;
      m_projectId = projectId;
      m_projectData = projectData;
      m_commandId = commandId;
    }

    public override string EnglishName => m_name;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Without a server the command reports the problem on the command line and fails instead of
      // throwing.
      var server = RhinoCode.ProjectServers.OfType<BaseRhino3DProjectServer>().FirstOrDefault();
      if (server is null)
      {
        RhinoApp.WriteLine($"Command \"{m_name}\" can not run: no project server is registered");
        return Result.Failure;
      }

      // The project is read only once; if reading fails m_project stays null, so the next run
      // tries again.
      if (m_project is null)
      {
        var load = new InvokeContext();
        load.Inputs["projectAssembly"] = GetType().Assembly;
        load.Inputs["projectId"] = m_projectId;
        load.Inputs["projectData"] = m_projectData;
        if (!server.TryInvoke("plugins/v1/deserialize", load) || !load.Outputs.TryGet("project", out m_project))
          return Result.Failure;
      }

      var context = new InvokeContext();
      context.Inputs["command"] = this;
      context.Inputs["project"] = m_project;
      context.Inputs["projectId"] = m_commandId;
      context.Inputs["doc"] = doc;
      context.Inputs["runMode"] = mode;
      // The command result depends only on whether the server handled the invocation.
      return server.TryInvoke("plugins/v1/run", context) ? Result.Success : Result.Failure;
    }
  }
}
