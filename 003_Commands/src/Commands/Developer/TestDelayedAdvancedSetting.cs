/*
 * A test command that prints the current value of a Boolean Toggle entry stored under the Test
 * child of the running Rhino application's plug-in settings.
 */
namespace Commands.Commands.Developer
{
  using Rhino;
  using Rhino.Commands;
  using Rhino.Input;
  using Rhino.Input.Custom;
  using Rhino.Geometry;
  using Rhino.DocObjects;
  using Rhino.PlugIns;
  using Rhino.Render;
  using Rhino.ApplicationSettings;
  using System.ComponentModel.Design;

  [CommandStyle(Style.TestCommand)]
  public class TestDelayedAdvancedSetting : Command
  {
    public TestDelayedAdvancedSetting()
    {
    }

    /// <summary>
    /// Read fresh on every access, with false as the default when no Toggle entry exists.
    /// </summary>
    private bool Toggle => PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false).AddChild("Test").GetBool("Toggle", false);

    public override string EnglishName => "TestDelayedAdvancedSetting";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      PersistentSettings testSettings = PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false).AddChild("Test");
      bool test = testSettings.GetBool("TestSettings", true);

      RhinoApp.WriteLine($"{EnglishName}: The test toggle has been twiddled to {Toggle}");

      return Rhino.Commands.Result.Success;
    }
}
}
