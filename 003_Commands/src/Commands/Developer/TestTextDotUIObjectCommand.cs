/*
 * Hidden command that asks for a point and places a CustomUserInterfaceObject there in the
 * document's viewport UI, starting with the "I" label that matches the object's initial state. The
 * dot stays until removed, for example by RemoveAllCustomUIObjects.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestTextDotUIObjectCommand : Command
    {
        public override string EnglishName => "TestTextDotUIObject";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var gp = new GetPoint();
            gp.SetCommandPrompt("Pick location for TextDot UI object");
            // Any result other than a picked point, such as pressing Escape, cancels the command.
            if (gp.Get() != GetResult.Point)
                return Result.Cancel;

            Point3d loc = gp.Point();
            string text = "I";  // default text

            var obj = new CustomUserInterfaceObject(doc, loc, text);
            if (!doc.ViewUserInterface.Add(obj))
            {
                RhinoApp.WriteLine("Failed to add TextDotUserInterfaceObject.");
                return Result.Failure;
            }

            
            return Result.Success;
        }

    }
}
