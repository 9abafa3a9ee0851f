/*
 * Hidden developer command that edits the "Shaded" display mode's attributes in place. It turns on
 * a custom ground plane at a fixed altitude of 123.456, with automatic altitude and shadow-only
 * switched off. It hides the SubD boundary, crease, edge, nonmanifold-edge and reflection-plane
 * previews. It then writes the edited description back and reports success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;


namespace Commands.Commands.Developer
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
    public class TestJalveTia2 : Command
    {
        public override string EnglishName { get { return "TestJalveTia2";  } }
        
        protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
        {
            var mode_shaded = Rhino.Display.DisplayModeDescription.FindByName("Shaded");
            var att = mode_shaded.DisplayAttributes;
            att.CustomGroundPlaneAltitude = 123.456;
            att.CustomGroundPlaneOn = true;
            att.CustomGroundPlaneShadowOnly = false;
            att.CustomGroundPlaneAutomaticAltitude = false;
            att.ShowSubDBoundary = false;
            att.ShowSubDCreases = false;
            att.ShowSubDEdges = false;
            att.ShowSubDNonmanifoldEdges = false;
            att.ShowSubDReflectionPlanePreview = false;
            // Writes the edited description back so the stored Shaded mode picks up the new
            // attributes.
            Rhino.Display.DisplayModeDescription.UpdateDisplayMode(mode_shaded);
            return Rhino.Commands.Result.Success;
        }
    }
}
