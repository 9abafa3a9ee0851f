/*
 * Runs remote script requests through the pipe server base class and supplies the run context they
 * use, plus a telemetry sink. Each request starts scripting languages first, and an execution
 * error is written to the Rhino command line and rethrown unchanged so the base class still sees
 * the original exception.
 */
using System;

using Rhino;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Remote.Api.Requests;
using Rhino.Runtime.Code.Remote.Server;
using Rhino.Runtime.Code.Languages;

using RhinoCodePlatform.Rhino3D.Projects;

namespace RhinoCodePlatform.Rhino3D
{
  internal sealed class Rhino3DServer : RCRPipeServer
  {
    public Rhino3DServer(IPlatform platform)
      : base(platform, RhinoCode.Logger) { }

    protected override void ExecScriptRequest(ScriptExecRequest script)
    {
      // No known way tell what language will the script be. We could change this to Rhino Script later and only initialise what we need to.
      Registrar.StartScriptingLanguages(LanguageSpec.Any, true);

      try
      {
        base.ExecScriptRequest(script);
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine($"Script server execute error:\n{ex}");
        throw;
      }
    }

    protected override RunContext CreateContext()
    {
      // Uses the reporter's default 200 millisecond delay and the same runner flag as plugin
      // command runs.
      var options = new RunContext
      {
        RestorePackages  = true,
        ProgressReporter = new Rhino3DRestoreProgressReporter()
      };

      options.Options["grasshopper.runner.asCommand"] = true;

      return options;
    }
  }

  internal class Rhino3DTelemetry : Telemetry
  {
    public override void Send(string action, string source)
    {
      Analytics.Send("editor", action, source, 1u);
    }

    public override void Send<TValue>(string action, string source, TValue payload)
    {
      var type = payload.GetType();
      // Only payloads whose runtime type is int are forwarded, and even then only action and
      // source are sent; the payload value itself is dropped.
      if (typeof(int).IsAssignableFrom(type))
        Send(action, source);
    }
  }
}
