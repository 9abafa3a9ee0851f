/*
 * Renders every image resource in ImageResources.ImageIdMap to square PNG files on the desktop,
 * once in the light theme and once in the dark theme. The user picks an edge length from 1 to 100
 * pixels, with 24 as the default, and that value also names the output folder, for example
 * rhino_bitmaps_24.
 */
using System;
using System.Drawing;
using System.IO;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestDumpPngs : Command
  {
    public override string EnglishName => "TestDumpPngs";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var value = 24;
      var rc = RhinoGet.GetInteger("Image Width", true, ref value, 1, 100);
      if (rc != Result.Success)
        return rc;

      var map = ImageResources.ImageIdMap;

      var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), $"rhino_bitmaps_{value}");
      if (!Directory.Exists(folder))
      {
        Directory.CreateDirectory(folder);
      }

      foreach (var kvp in map)
      {
        var name = kvp.Value.Item1;
        var id = kvp.Key;

        // For each theme, the SVG is fetched before CreateBitmap runs. The trailing true in the
        // second pass selects the dark variant.
        ImageResources.SvgFromResourceId(id);
        var lightBitmap = ImageResources.CreateBitmap(id, value, value);
        // A resource that fails to render gives null and is skipped instead of being saved.
        if (lightBitmap != null)
        {
          var saveLightPath = Path.Combine(folder, name);
          // The map's name is used as the file name, so a name such as "Layer.svg" is saved as
          // "Layer.png" here and as "Layer_dark.png" in the dark pass.
          saveLightPath = saveLightPath.Replace(".svg", ".png");

          lightBitmap.Save(saveLightPath, System.Drawing.Imaging.ImageFormat.Png);
        }

        ImageResources.SvgFromResourceId(id, true);
        var darkBitmap = ImageResources.CreateBitmap(id, value, value, true);
        if (darkBitmap != null)
        {
          var saveDarkPath = Path.Combine(folder, name);
          saveDarkPath = saveDarkPath.Replace(".svg", "_dark.png");

          darkBitmap.Save(saveDarkPath, System.Drawing.Imaging.ImageFormat.Png);
        }
      }
      return Result.Success;
    }
  }
}
