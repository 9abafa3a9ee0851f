/*
 * Toggles the package manager's "Sources" setting between a base server string and that string
 * with "/v2" appended, then prints the old and new values.
 */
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
      PersistentSettings packageSettings = PlugIn
        .GetPluginSettings(RhinoApp.CurrentRhinoId, false)
        .GetChild("Options")
        .GetChild("PackageManager");
      string server = packageSettings.GetString("Sources");
      string oldServer = server;
      string newServer = "https://yak.rhino3d.com";
      string serverVersion = "/v2";
      // Only an exact match with the base string gets "/v2". Any other value, including the "/v2"
      // form, resets to the base string.
      if (server == newServer)
        server += serverVersion;
      else
        server = newServer;

      // The value is written straight back into the same settings node it was read from.
      packageSettings.SetString("Sources", server);

      RhinoApp.WriteLine(oldServer + " -> " + server);

      return Result.Success;
    }
  }
}
