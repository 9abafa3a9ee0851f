/*
 * Prints diagnostics that compare a tab interval of three font sizes with the measured width of
 * "www" in Arial Regular at 12 pt. It also reports the raw and halved editor font size from a
 * native call.
 */
using System;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Runtime;
using Rhino.UI;
using Eto.Drawing;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestTabDiagnosticsCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestTabDiagnostics";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Needs an exact family and face match; if none is found, the command prints a note and
      // still returns Success.
      var font = Rhino.DocObjects.Font.InstalledFonts().FirstOrDefault(f => f.FamilyName == "Arial" && f.FaceName == "Regular");
      if (font == null)
      {
        RhinoApp.WriteLine("Arial Regular not found");
        return Result.Success;
      }

      float fontSize = 12;
      string testString = "www";

      var rhinoFont = font.ToEto(fontSize);
      var measured = rhinoFont.MeasureString(testString).Width;

      // Show what RHC_TextEditFontSize returns
      var rawSize = UnsafeNativeMethods.RHC_TextEditFontSize();
      // Halves the native value: a raw 24 gives 12.
      var editorFontSize = rawSize / 2.0f;

      // Our tab interval
      var tabInterval = 3 * fontSize;
      // On Windows, converts points to pixels at 96/72. For 12 pt, 3 × 12 = 36 becomes 48; on
      // macOS it stays 36.
      if (!HostUtils.RunningOnOSX)
        tabInterval *= 96.0f / 72.0f;

      RhinoApp.WriteLine($"Platform: {(HostUtils.RunningOnOSX ? "macOS" : "Windows")}");
      RhinoApp.WriteLine($"  RHC_TextEditFontSize() raw: {rawSize}");
      RhinoApp.WriteLine($"  editorFontSize (/ 2):       {editorFontSize:F4}");
      RhinoApp.WriteLine($"Font size: {fontSize}pt, text: \"{testString}\"");
      RhinoApp.WriteLine($"  Eto MeasureString:          {measured:F4}");
      RhinoApp.WriteLine($"  Tab interval (3em):         {tabInterval:F4}");
      // The tab interval divided by the measured width of "www"; for example 48 / 24 gives 2.
      RhinoApp.WriteLine($"  Tab/Char ratio:             {tabInterval / measured:F4}");

      return Result.Success;
    }
  }
}
