/*
 * Reports package-restore progress either to the console through the base reporter or to the Rhino
 * status bar. In status-bar mode a one-shot UI timer shows the meter after the constructor's delay
 * unless a completion report arrived first; each progress report advances the meter by one and
 * pumps the UI loop so it repaints, and the completion report hides it.
 */
using Rhino.Runtime.Code;

using Rhino;
using Rhino.UI;
using Rhino.PlugIns;
using Rhino.Commands;

using Eto.Forms;

namespace RhinoCodePlatform.Rhino3D
{
  public sealed class Rhino3DRestoreProgressReporter : Registrar.RhinoRestoreProgressReporter
  {
    /// <summary>
    /// The meter starts at 50 of 100 and rises by one per report, so the third report shows 52; it
    /// counts reports, not real progress.
    /// </summary>
    private const int START = 50;
    private readonly UITimer _timer;

    private bool _completed = false;
    private int _offset = START;

    public Rhino3DRestoreProgressReporter(double waitMiliSecondsBeforeStart = 200)
    {
      if (!IsSendingReportsToConsole)
      {
        double seconds = waitMiliSecondsBeforeStart / 1000;
        // A zero delay creates no timer, leaving Report alone to update and hide the meter.
        if (seconds == 0) return;

        _timer = new UITimer((_1, _2) =>
        {
          _timer.Stop();
          if (_completed) return;

          StatusBar.ShowProgressMeter(0, 100, Localization.LocalizeString("Restoring Script Packages", 31), true, false);
          Application.Instance.RunIteration();
        });

        _timer.Interval = seconds;
        _timer.Start();
      }
    }

    public override void Report(ProgressReport report)
    {
      if (IsSendingReportsToConsole)
      {
        base.Report(report);
        return;
      }

      if (report.IsComplete)
      {
        _completed = true;
        StatusBar.HideProgressMeter();
      }
      else
      {
        StatusBar.UpdateProgressMeter(report.Message, _offset, true);
        Application.Instance.RunIteration();
        _offset++;
      }
    }
  }
}
