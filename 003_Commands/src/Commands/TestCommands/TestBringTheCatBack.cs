/*
 * Toggles which pair of light and dark SVG icons is mapped to one image resource id. Each run
 * flips the Enabled flag and replaces the id's entry in ImageIdMap. It then records or removes the
 * choice under an IconSwitch child of the application settings. Finally it purges the cached icon
 * and refreshes icons so the swap shows.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.ImageResources;
using Newtonsoft.Json.Linq;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestBringTheCatBack : Command
  {
    public override string EnglishName => "TestBringTheCatBack";

    private PersistentSettings IconSwitch => PersistentSettings.RhinoAppSettings.AddChild("IconSwitch");
    
    /// <summary>
    /// Enabled starts false and lives only on this command object, so the first run switches to the
    /// Smash icons and the next run switches back.
    /// </summary>
    private bool Enabled { get; set; }

    private Tuple<string, string> CatSplatTuple { get; } =
      new Tuple<string, string>("Surface_Tools_Smash.svg", "Surface_Tools_Smash_darkmode.svg");
    
    private Tuple<string, string> NoCatTuple { get; } =
      new Tuple<string, string>("Surface_Tools_Surface_Flattening_Smash.svg", "Surface_Tools_Surface_Flattening_Smash_darkmode.svg");
    
    private Guid ResourceId { get; } = new Guid("42e3eda1-8902-4b90-bdff-ab542939d443");
    
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Enabled = !Enabled;

      // The previous pair is removed first so that only the newly chosen pair stays mapped to the
      // id.
      ImageIdMap.Remove(ResourceId);
      
      if (Enabled)
      {
        RhinoApp.WriteLine("The cat is back!");
        ImageIdMap.Add(ResourceId, CatSplatTuple);
        
        IconSwitch.AddChild(ResourceId.ToString()).SetString("Light", CatSplatTuple.Item1);
        IconSwitch.AddChild(ResourceId.ToString()).SetString("Dark", CatSplatTuple.Item2);
      }
      else
      {
        RhinoApp.WriteLine("The cat has gone away");
        ImageIdMap.Add(ResourceId, NoCatTuple);
        
        IconSwitch.DeleteChild(ResourceId.ToString());
        IconSwitch.DeleteChild(ResourceId.ToString());
      }

      IconSwitch.HiddenFromUserInterface = true;
      
      ImageCache.PurgeIcon(ResourceId);
      OldCodeExtensions.RefreshIcons();

      return Result.Success;
    }
  }
}
