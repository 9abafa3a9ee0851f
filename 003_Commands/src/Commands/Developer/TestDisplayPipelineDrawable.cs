/*
 * Shows the DisplayPipelineDrawable test form, owned by the main window, when the platform
 * supports it. Otherwise it prints a message and fails.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Opens the test form for <see cref="DisplayPipelineDrawable"/> on platforms where it is
    /// supported.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class TestDisplayPipelineDrawable : Command
    {
        public override string EnglishName { get { return "TestDisplayPipelineDrawable"; } }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Checked before anything else, so the form is never created where IsSupported is
            // false.
            if (!DisplayPipelineDrawable.IsSupported)
            {
                RhinoApp.WriteLine("DisplayPipelineDrawable has no handler on this platform yet.");
                return Result.Failure;
            }
            var form = new DisplayPipelineDrawableTestForm { Owner = RhinoEtoApp.MainWindow };
            // Show does not block, so the command returns Success while the form stays open.
            form.Show();
            return Result.Success;
        }
    }
}
