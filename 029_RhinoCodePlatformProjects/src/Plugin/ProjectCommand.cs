using System;
using Rhino;
using Rhino.Commands;
using Result = Rhino.Commands.Result;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// A command of a built plug-in: it runs the script the project packed for it.
  /// </summary>
  public abstract class ProjectCommand : Command
  {
    readonly string m_name;
    readonly string m_scriptText;
    Code m_code;

    protected ProjectCommand(string name, string scriptText)
    {
      m_name = name;
      m_scriptText = scriptText;
    }

    public override string EnglishName => m_name;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      try
      {
        if (m_code is null)
        {
          m_code = RhinoCode.CreateCode(m_scriptText);
          // The script of a host command uses the host's API.
          m_code.References.Add(CompileReference.FromPath(typeof(RhinoDoc).Assembly.Location));
        }
        m_code.Run(new RunContext(m_name));
        return Result.Success;
      }
      catch (ExecuteException error)
      {
        RhinoApp.WriteLine(error.ToString());
        return Result.Failure;
      }
    }
  }
}
