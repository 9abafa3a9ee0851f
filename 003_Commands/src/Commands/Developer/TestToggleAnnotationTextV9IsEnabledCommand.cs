/*
 * Hidden command that flips the V9 annotation text setting and prints which text version is now
 * enabled.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Annotations;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestToggleAnnotationTextV9IsEnabledCommand : Command
    {
        public override string EnglishName => "TestToggleAnnotationTextV9IsEnabled";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Negating the current flag means each run switches between V9 and V8; the printed
            // message is chosen from this new value.
            bool b = !V9Functions.GetAnnotationTextV9IsEnabled();
            V9Functions.SetAnnotationTextV9IsEnabled(b);

            RhinoApp.WriteLine((b ? "V9" : "V8") + " annotation text is now enabled.");

            return Result.Success;
        }
    }
}
