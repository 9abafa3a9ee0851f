// Stand-in for the CAD host program: its History command, whose Record option turns the recording of
// history by the commands on or off (the objects made while it is on are rebuilt when their inputs change).
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Host
{
  public class HistoryCommand : Command
  {
    public override string EnglishName { get { return "History"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var record = new OptionToggle(HistorySettings.RecordingEnabled, "No", "Yes");
      var go = new GetOption();
      go.SetCommandPrompt("History options");
      go.AddOptionToggle("Record", ref record);
      go.AcceptNothing(true);
      GetResult rc;
      while ((rc = go.Get()) == GetResult.Option) HistorySettings.RecordingEnabled = record.CurrentValue;
      return rc == GetResult.Nothing ? Result.Success : Result.Cancel;
    }
  }
}
