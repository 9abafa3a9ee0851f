/*
 * Hidden, non-repeating command that does nothing on Windows; elsewhere it sets up a
 * ContentManager for render textures with localization on, calls RestoreContent, and prints the
 * target content path with a success or error message.
 */
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Geometry.Intersect;
using Rhino.Display;
using Rhino.UI;
using Rhino;
using Rhino.ContentManager;
using Rhino.Runtime;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden | Style.DoNotRepeat)]
    public class TestRestoreRenderContent : Command
    {
        public override string EnglishName => "TestRestoreRenderContent";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Windows hosts exit with Result.Nothing before any content manager is created.
            if (HostUtils.RunningOnWindows)
                return Result.Nothing;

            var contentManager = new ContentManager();

            // Both settings are assigned before RestoreContent, so the call runs with them in
            // place.
            contentManager.ShouldLocalize = true;
            contentManager.Type = ContentManagerType.RenderTexture;
            var res = contentManager.RestoreContent();

            if (res)
            {
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Content restored to {0}", 1810), contentManager.TargetContentPath));
                return Result.Success;
            }
            RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error restoring to {0}", 1811), contentManager.TargetContentPath));
            return Result.Failure;
        }
    }
}
