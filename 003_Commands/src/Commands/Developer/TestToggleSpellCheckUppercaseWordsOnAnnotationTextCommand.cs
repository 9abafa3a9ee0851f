/*
 * Inverts the persisted switch that makes annotation spell checking also check upper-case words,
 * then prints the new state.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestToggleSpellCheckUppercaseWordsOnAnnotationTextCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestToggleSpellCheckUppercaseWordsOnAnnotationText";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The default is true when unset, so the first run turns checking of upper-case words off.
      var enabled = !RhinoAppSettings.GetBool("AnnotationSpellCheckUppercaseWords", true);
      RhinoAppSettings.SetBool("AnnotationSpellCheckUppercaseWords", enabled);
      var state = enabled ? "on" : "off";
      RhinoApp.WriteLine("Spell checking of upper-case words in annotation text is now " + state + " (takes effect the next time you open an annotation text editor).");

      return Result.Success;
    }
  }
}
