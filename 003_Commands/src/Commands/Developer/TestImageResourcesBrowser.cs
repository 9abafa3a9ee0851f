/*
 * Opens the Image Resources Browser so the user can pick an image, then looks up the returned id
 * in ImageIdMap. It writes the id and its string pair to the command line.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.ScriptRunner)]
    public class TestImageResourcesBrowser : Command
    {
        public override string EnglishName
        {
            get { return "TestImageResourcesBrowser"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Opens the Image Resources Browser and returns a guid that in Rhino.UI.ImageResources.ImageIdMap holds the tuple
            var id = Rhino.UI.ImageResources.Browse("Select tool-bar bitmap", Rhino.UI.RhinoEtoApp.MainWindow);
            // An empty Guid means nothing was picked, so the command cancels.
            if (id == Guid.Empty)
                return Result.Cancel;
            Tuple<string, string> images;
            Rhino.UI.ImageResources.ImageIdMap.TryGetValue(id, out images);
            // TryGetValue leaves images null when the id is not in the map; that case also ends as
            // Cancel, not Failure.
            if(null == images)
                return Result.Cancel;
            RhinoApp.WriteLine($"Selected->({id})->{images}");
            return Result.Success;
        }
    }
}
