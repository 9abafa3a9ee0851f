/*
 * A hidden command prints the curve thickness usage, scale and thickness of the display mode named
 * "Wireframe", then sets them to fixed values and writes the mode back with UpdateDisplayMode.
 */
namespace Commands.Commands.Developer
{
    using Rhino.Commands;
    using Rhino.Display;

    [CommandStyle(Rhino.Commands.Style.Hidden)]
    public class TestQualeRexSetCurveThicknessProps : Command
    {
        public override string EnglishName => "TestQualeRexSetCurveThicknessProps";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            DisplayModeDescription desc = DisplayModeDescription.FindByName("Wireframe");
            // If no mode with that name exists, nothing is changed and the command still returns
            // Success.
            if (desc != null)
            {
                Rhino.RhinoApp.WriteLine("Usage: " + desc.DisplayAttributes.CurveThicknessUsage.ToString());
                Rhino.RhinoApp.WriteLine(string.Format("Scale: {0}", desc.DisplayAttributes.CurveThicknessScale));
                Rhino.RhinoApp.WriteLine(string.Format("Thickness: {0}", desc.DisplayAttributes.CurveThickness));
                desc.DisplayAttributes.CurveThicknessUsage = DisplayPipelineAttributes.CurveThicknessUse.ForceOff;
                desc.DisplayAttributes.CurveThickness = (byte)3;
                desc.DisplayAttributes.CurveThicknessScale = 2.3f;
                // This writes the edited attributes back to the display mode, and the printed
                // lines above show the values from before the change.
                DisplayModeDescription.UpdateDisplayMode(desc);

            }

            return Result.Success;
        }
    }
}
