/*
 * Hidden Rhino command that, on each run, builds a new TopRowButtonsForm bound to the
 * "TopRowButtonsSize" setting and shows it without waiting for it to close, then reports success.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.Developer
{
    // This command instantiates the Eto form
    [CommandStyle(Style.Hidden)]
    public class SetTopRowButtonsCommand : Command
    {
        public SetTopRowButtonsCommand()
        {
            // Instance points to the most recently constructed command object.
            Instance = this;
        }

        public static SetTopRowButtonsCommand Instance { get; private set; }

        public override string EnglishName => "SetTopRowButtonsSize";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var form = new TopRowButtonsForm("TopRowButtonsSize");
            form.Show();
            return Result.Success;
        }
    }
}
