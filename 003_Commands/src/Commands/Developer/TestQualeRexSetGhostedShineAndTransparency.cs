/*
 * A hidden command prints the front and back material shine and transparency of the display mode
 * named "Ghosted". It then sets both sides to a shine of 127 and a transparency of 0.35 and writes
 * the mode back with UpdateDisplayMode.
 */
namespace Commands.Commands.Developer
{
    using Rhino.Commands;
    using Rhino.Display;

    [CommandStyle(Rhino.Commands.Style.Hidden)]
    public class TestQualeRexSetGhostedShineAndTransparency : Command
    {
        public override string EnglishName => "TestQualeRexSetGhostedShineAndTransparency";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            DisplayModeDescription desc = DisplayModeDescription.FindByName("Ghosted");
            // A missing "Ghosted" mode is skipped without any message, and the command still
            // returns Success.
            if (desc != null)
            {
                Rhino.RhinoApp.WriteLine(string.Format("FrontShine: {0}", desc.DisplayAttributes.FrontMaterialShine));
                Rhino.RhinoApp.WriteLine(string.Format("BackShine: {0}", desc.DisplayAttributes.BackMaterialShine));
                Rhino.RhinoApp.WriteLine(string.Format("FrontTransparency: {0}", desc.DisplayAttributes.FrontMaterialTransparency));
                Rhino.RhinoApp.WriteLine(string.Format("BackTransparency: {0}", desc.DisplayAttributes.BackMaterialTransparency));
                // Front and back receive identical values, so after a run both faces share one
                // shine and one transparency.
                desc.DisplayAttributes.FrontMaterialShine = 127;
                desc.DisplayAttributes.FrontMaterialTransparency = 0.35;

                desc.DisplayAttributes.BackMaterialShine = 127;
                desc.DisplayAttributes.BackMaterialTransparency = 0.35;
                // This stores the modified description, and the values printed above are kept as
                // the before-state for comparison.
                DisplayModeDescription.UpdateDisplayMode(desc);

            }

            return Result.Success;
        }
    }
}
