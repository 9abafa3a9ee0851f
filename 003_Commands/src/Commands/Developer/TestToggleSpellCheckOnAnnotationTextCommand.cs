/*
 * Inverts the persisted spell-check switch for annotation text and prints whether it is now on or
 * off.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestToggleSpellCheckOnAnnotationTextCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestToggleSpellCheckOnAnnotationText";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // An unset value reads as true, so the first run on a fresh setup turns spell checking off.
      var enabled = !RhinoAppSettings.GetBool("AnnotationSpellCheck", true);
      RhinoAppSettings.SetBool("AnnotationSpellCheck", enabled);
      var state = enabled ? "on" : "off";
      RhinoApp.WriteLine("Annotation text spell checking is now " + state + " (takes effect the next time you open an annotation text editor).");

      return Result.Success;
    }
  }
}
