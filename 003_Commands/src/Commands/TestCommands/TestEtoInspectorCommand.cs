/*
 * Toggles the EtoInspector boolean in Rhino's application settings and reports the new state. A
 * missing setting is first written as false, so the first run enables it.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.TestCommands;

[CommandStyle(Style.ScriptRunner)]
public class TestEtoInspectorCommand : Command
{
  public override string EnglishName => "TestEtoInspector";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    // When the key is absent, TryGetBool leaves enabled as false, which the flip below turns into
    // true.
    if(!Rhino.PersistentSettings.RhinoAppSettings.TryGetBool("EtoInspector", out bool enabled))
      Rhino.PersistentSettings.RhinoAppSettings.SetBool("EtoInspector", false);

    enabled = !enabled;
    Rhino.PersistentSettings.RhinoAppSettings.SetBool("EtoInspector", enabled);
    if (enabled)
      RhinoApp.WriteLine("Enabled the Eto Inspector");
    else
      RhinoApp.WriteLine("Disabled the Eto Inspector");

    return Result.Success;
  }
}
