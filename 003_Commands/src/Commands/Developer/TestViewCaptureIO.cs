/*
 * Hidden developer command that round-trips a ViewCaptureSettings through the command's persistent
 * Settings: it saves one with DrawGrid on, then loads into a new instance.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Tests <see cref="ViewCaptureSettings"/> persistence API.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class TestViewCaptureIO : Command
    {
        /// <summary>
        /// The command name is taken from the class name.
        /// </summary>
        public override string EnglishName => nameof(TestViewCaptureIO);

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var viewCaptureSettings1 = new ViewCaptureSettings
            {
                DrawGrid = true
            };

            // The key "PrintSettings" must match the key passed to Load below, or nothing saved
            // here is read back.
            viewCaptureSettings1.Save("PrintSettings", Settings); 

            var viewCaptureSettings2 = new ViewCaptureSettings();
            viewCaptureSettings2.Load("PrintSettings", Settings);

            return Result.Success;
        }
    }
}
