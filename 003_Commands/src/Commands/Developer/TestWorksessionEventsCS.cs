/*
 * Lets a hidden command toggle one static handler on the RhinoDoc.WorksessionFileChanged event,
 * with a static flag choosing on each run whether to add or remove it.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  // User test for RH-95912: subscribe to Rhino.RhinoDoc.WorksessionFileChanged and echo
  // every change (kind, doc_sn, model_sn, path). Run once to subscribe, run again to
  // unsubscribe.
  [CommandStyle(Style.Hidden)]
  public class TestWorksessionEventsCS : Command
  {
    /// <summary>
    /// Static, so the state survives between runs of the command; it keeps a second run from adding
    /// the same handler twice.
    /// </summary>
    private static bool s_subscribed;

    public override string EnglishName => "TestWorksessionEventsCS";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (s_subscribed)
      {
        // No stored delegate is needed to unsubscribe, because a new delegate to the same static
        // method compares equal to the one that was added.
        Rhino.RhinoDoc.WorksessionFileChanged -= OnWorksessionFileChanged;
        s_subscribed = false;
        RhinoApp.WriteLine("[RH-95912 C#] TestWorksessionEventsCS handler: OFF");
      }
      else
      {
        Rhino.RhinoDoc.WorksessionFileChanged += OnWorksessionFileChanged;
        s_subscribed = true;
        RhinoApp.WriteLine("[RH-95912 C#] TestWorksessionEventsCS handler: ON");
        RhinoApp.WriteLine("[RH-95912 C#] Try _Worksession to attach/detach a .3dm; events will print here.");
      }
      return Result.Success;
    }

    private static void OnWorksessionFileChanged(object sender, Rhino.RhinoDoc.WorksessionFileChangedEventArgs e)
    {
      // Falls back to 0 when the event carries no document, so a line is still printed.
      uint docSn = e.Document?.RuntimeSerialNumber ?? 0;
      RhinoApp.WriteLine(string.Format(
        "[RH-95912 C#] Worksession {0}: doc_sn={1} model_sn={2} path=\"{3}\"",
        e.ChangeKind,
        docSn,
        e.WorksessionModelRuntimeSerialNumber,
        e.FilePath ?? "<none>"));
    }
  }
}
