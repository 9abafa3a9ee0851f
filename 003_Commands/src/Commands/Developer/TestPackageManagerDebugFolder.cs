/*
 * Two test commands for the Package Manager: one flips the UseDebugFolder setting and prints the
 * install folder, the other starts a package update check.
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
  using Rhino.PlugIns;

  [CommandStyle(Style.TestCommand)]
  public class TestPackageManagerDebugFolderCommand : Command
  {
    public override string EnglishName => "TestPackageManagerDebugFolder";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var packageManagerSettings = PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false).GetChild("Options").GetChild("PackageManager");
      const string useDebugFolderKey = "UseDebugFolder";

      // Flips the stored value; with nothing stored, the default false makes the first run turn it
      // on.
      bool enableDebugFolder = !packageManagerSettings.GetBool(useDebugFolderKey, false);
      packageManagerSettings.SetBool(useDebugFolderKey, enableDebugFolder);

      // Queried after the setting is written, so the printed folder is looked up with the new
      // value in place.
      string destinationFolder = HostUtils.AutoInstallPlugInFolder(true);

      RhinoApp.WriteLine("Package Manager install directory: {0}", destinationFolder);

      return Rhino.Commands.Result.Success;
    }
  }

  [CommandStyle(Style.TestCommand)]
  public class TestPackageManagerCheckForUpdatesCommand : Command
  {
    public override string EnglishName => "TestPackageManagerCheckForUpdates";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // The returned task is not awaited, so the command reports Success as soon as the update
      // starts.
      PackageManager.UpdatePackagesAsync(0);
      return Rhino.Commands.Result.Success;
    }
  }
}
