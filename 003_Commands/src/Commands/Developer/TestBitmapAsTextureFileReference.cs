/*
 * Loads a PNG from a fixed path into a System.Drawing bitmap, converts it with
 * BitmapAsTextureFileReference using the id 12345, and assigns the resulting file reference to a
 * new Texture.
 */
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBitmapAsTextureFileReference : Command
  {
    public override string EnglishName => "TestBitmapAsTextureFileReference";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var bitmap = new Bitmap(@"C:\Users\someuser\Pictures\TorusGlow.png");
      var fileReference = bitmap.BitmapAsTextureFileReference(12345u);
      var texture = new Texture
      {
        FileReference = fileReference
      };
      return Result.Success;
    }
  }
}
