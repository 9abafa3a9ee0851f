/*
 * Each run toggles a handler on HostUtils.OnExceptionReport that shows the reported exception's
 * message in a message box.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestExceptionReport : Rhino.Commands.Command
  {
    /// <summary>
    /// Tracks whether Report is subscribed, so the handler is removed only after a matching add and
    /// is never added twice.
    /// </summary>
    private bool _enabled;

    public override string EnglishName => "TestExceptionReport";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (_enabled)
      {
        HostUtils.OnExceptionReport -= Report;
      }
      else
      {
        HostUtils.OnExceptionReport += Report;
      }
      _enabled = !_enabled;
      RhinoApp.WriteLine(_enabled ? "Exception report enabled" : "Exception report disabled");
      return Result.Success;
    }

    private void Report(object sender, Exception e)
    {
      MessageBox.Show(e.Message, "Exception", MessageBoxType.Information);
    }
  }
}
