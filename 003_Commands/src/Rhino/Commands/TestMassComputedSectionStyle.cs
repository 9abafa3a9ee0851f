/*
 * Asks for one object and then one clipping plane, and computes the object's section style from
 * its own attributes combined with the clipping plane's attributes. Both prompts use the same
 * loop, and the section style is computed only after both objects have been chosen.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Rhino.Commands
{
    [CommandStyle(Style.Scriptable)]
    public class TestMassComputedSectionStyle : Command
    {
        public override string EnglishName => "TestComputedSectionStyle";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rhdoc = RhinoDoc.ActiveDoc;

            RhinoObject object_to_section = null;
            while (true)
            {
                var go = new GetObject();
                // Preselection is disabled, so the user must pick during this prompt even if
                // objects are already selected.
                go.DisablePreSelect();
                go.SetCommandPrompt("Select Object:");
                go.GeometryFilter = ObjectType.AnyObject;
                GetResult get_rc = go.Get();

                if (get_rc == GetResult.Object)
                {
                    if (go.ObjectCount != 1)
                        return Result.Cancel;

                    ObjRef obref = go.Object(0);
                    if (obref != null)
                    {
                        object_to_section = obref.Object();
                        break;
                    }
                }
                else
                {
                    // Cancel ends the command with Nothing, while pressing Enter or any other
                    // non-object result shows the prompt again.
                    if (get_rc == GetResult.Cancel)
                        return Result.Nothing;
                    if (get_rc == GetResult.Nothing)
                        continue;
                }
            }

            RhinoObject section_object = null;
            while (true)
            {
                var go = new GetObject();
                go.DisablePreSelect();
                go.SetCommandPrompt("Select clipping plabe:");
                go.GeometryFilter = ObjectType.ClippingPlane;
                GetResult res = go.Get();

                if (res == GetResult.Object)
                {
                    // Exactly one clipping plane is expected; any other count cancels the command.
                    if (go.ObjectCount != 1) return Result.Cancel;

                    ObjRef obref = go.Object(0);
                    if (obref != null)
                    {
                        section_object = obref.Object();
                        break;
                    }
                }
                else
                {
                    if (res == GetResult.Cancel)
                        return Result.Nothing;
                    if (res == GetResult.Nothing)
                        continue;
                }
            }

            // The clipping plane's attributes, not the clipping plane object itself, are passed
            // together with the document.
            var section_style = object_to_section.Attributes.ComputedSectionStyle(doc, section_object.Attributes, false, System.Guid.Empty);
            return Result.Success;
        }
    }
}
