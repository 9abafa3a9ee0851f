/*
 * A test command that clears the UnknownUserDataBlockList entry by writing an empty string list
 * under that key in this plug-in's PackageManager command settings.
 */
namespace Commands.Commands.Developer
{
  using Rhino;
  using Rhino.Commands;
  using Rhino.Input;
  using Rhino.Input.Custom;
  using Rhino.Geometry;
  using Rhino.DocObjects;
  using Rhino.Runtime;
  using System.ComponentModel.Design;

  [CommandStyle(Style.TestCommand)]
  public class TestPackageManagerClearUserDataIgnoreList : Command
  {
    public override string EnglishName => "TestPackageManagerClearUserDataIgnoreList";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      const string UnknownUserDataBlockListKey = "UnknownUserDataBlockList";
      var commandSettings = CommandsPlugIn.Instance.CommandSettings("PackageManager");
      // Writing an empty array replaces every item previously stored under the key.
      commandSettings.SetStringList(UnknownUserDataBlockListKey, new string [0]);

      return Rhino.Commands.Result.Success;
    }
  }
}
