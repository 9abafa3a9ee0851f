using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestTogglePackageServerVersion : Command
  {
    public override string EnglishName => "TestTogglePackageServerVersion";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Settings path Options/PackageManager under Rhino's own plug-in id.
      PersistentSettings packageSettings = PlugIn
        .GetPluginSettings(RhinoApp.CurrentRhinoId, false)
        .GetChild("Options")
        .GetChild("PackageManager");
      string oldServer = packageSettings.GetString("Sources");
      string oldServerString = oldServer;
      string newServer = "https://yak.rhino3d.com";
      string serverVersion = "/v2";
      // Toggles between the bare address and that address plus "/v2". Any other stored value is
      // replaced by the bare address, so it takes two runs to reach "/v2".
      if (oldServer == newServer)
        oldServer += serverVersion;
      else
        oldServer = newServer;

      packageSettings.SetString("Sources", oldServer);

      RhinoApp.WriteLine(oldServerString + " -> " + oldServer);

      return Result.Success;
    }
  }
}
