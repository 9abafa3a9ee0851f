// Stand-in for the CAD host program: its Print command, which raises the print callback a plug-in
// registered by name with the active document: "ShowPrintDialog", or "ScriptedPrint" for -Print.
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;

namespace Host
{
  public class PrintCommand : Command
  {
    public override string EnglishName { get { return "Print"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      using (var args = new NamedParametersEventArgs())
      {
        args.Set("doc", doc.RuntimeSerialNumber);
        if (!HostUtils.ExecuteNamedCallback(mode == RunMode.Scripted ? "ScriptedPrint" : "ShowPrintDialog", args))
        {
          RhinoApp.WriteLine("No plug-in prints.");
          return Result.Failure;
        }
        return args.TryGetInt("result", out int result) ? (Result)result : Result.Failure;
      }
    }
  }
}
