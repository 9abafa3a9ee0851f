/*
 * Lets the user switch the Eto display pipeline profiler on or off, or reset it, from the command
 * line and then write its JSON report to a file. The prompt loop repeats while options are picked.
 * Only Enter, which Get reports as GetResult.Nothing, moves on to WriteReport, and any other
 * result cancels. WriteReport stops early when nothing has been recorded. In interactive mode it
 * asks for a save path, and otherwise it writes to a timestamped file in the temp folder.
 */
using System;
using System.IO;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using SaveFileDialog = Rhino.UI.Internal.FileDialogs.SaveFileDialog;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestEtoDisplayPipelineProfile : Command
    {
        public override string EnglishName { get { return "TestEtoDisplayPipelineProfile"; } }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Seeded from the profiler's current state so the prompt shows what is actually in
            // effect.
            var profilingToggle = new OptionToggle(EtoDisplayPipelineProfiler.Enabled, "Off", "On");
            using (var go = new GetOption())
            {
                go.SetCommandPrompt("Eto display pipeline profiling. Press Enter to write the report");
                go.AddOptionToggle("Profiling", ref profilingToggle);
                int resetOption = go.AddOption("Reset");
                // Makes Enter return GetResult.Nothing, which is the signal to write the report.
                go.AcceptNothing(true);
                GetResult result;
                while (true)
                {
                    result = go.Get();
                    if (result != GetResult.Option)
                        break;
                    // Any option other than Reset is the Profiling toggle. Get has already updated
                    // its CurrentValue through the ref, so it only needs copying to the profiler.
                    if (go.Option().Index == resetOption)
                    {
                        EtoDisplayPipelineProfiler.Reset();
                        RhinoApp.WriteLine("Eto display pipeline profile reset.");
                    }
                    else
                    {
                        EtoDisplayPipelineProfiler.Enabled = profilingToggle.CurrentValue;
                        RhinoApp.WriteLine("Eto display pipeline profiling {0}.", profilingToggle.CurrentValue ? "on" : "off");
                    }
                }
                // Escape or any other non-option result leaves without writing.
                if (result != GetResult.Nothing)
                    return Result.Cancel;
            }
            return WriteReport(mode);
        }

        static Result WriteReport(RunMode mode)
        {
            // The hint differs by whether profiling is on, telling the user what step is missing.
            if (!EtoDisplayPipelineProfiler.HasData)
            {
                RhinoApp.WriteLine(EtoDisplayPipelineProfiler.Enabled
                    ? "Nothing recorded yet. Draw something through an Eto graphics over a DisplayPipeline, then run this again."
                    : "Nothing recorded. Set Profiling=On, redraw, then run this again.");
                return Result.Nothing;
            }
            var path = DefaultPath();
            // Scripted runs skip the dialog and write to the default temp path.
            if (mode == RunMode.Interactive)
            {
                var dialog = new SaveFileDialog
                {
                    FileName = Path.GetFileName(path),
                    InitialDirectory = Path.GetDirectoryName(path),
                    Filter = "JSON (*.json)|*.json"
                };
                if (!dialog.ShowSaveDialog())
                    return Result.Cancel;
                path = dialog.FileName;
            }
            try
            {
                // WriteAllText replaces an existing file, and any I/O error is reported as Failure
                // instead of propagating.
                File.WriteAllText(path, EtoDisplayPipelineProfiler.ReportJson());
            }
            catch (Exception ex)
            {
                RhinoApp.WriteLine("Could not write {0}: {1}", path, ex.Message);
                return Result.Failure;
            }
            RhinoApp.WriteLine("Eto display pipeline profile written to {0}", path);
            return Result.Success;
        }

        static string DefaultPath()
        {
            // The stamp has one-second resolution, so two reports written in the same second get
            // the same name and the later one replaces the earlier.
            var stamp = string.Format("EtoDisplayPipelineProfile-{0:yyyyMMdd-HHmmss}.json", DateTime.Now);
            return Path.Combine(Path.GetTempPath(), stamp);
        }
    }
}
