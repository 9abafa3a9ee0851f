/*
 * Writes a package manifest into the auto-install folder, opens the package manager dialog through
 * reflection, and polls its installed list until the package appears. Its name, version and
 * description must match the manifest. The package sources setting is replaced for the test, and
 * it is restored along with the folder afterwards.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Tests
{
  /// <summary>The package manager dialog of part 003 on the headless Eto platform.</summary>
  [Collection("Host commands")]
  public class CommandsPackageManagerUiTests
  {
    [Fact]
    public void PackageManagerDialogListsTheInstalledPackages()
    {
      using (var s = new CommandsTests.Session())
      {
        // The package folder is laid out as name, then version.
        var folder = Path.Combine(Rhino.Runtime.HostUtils.AutoInstallPlugInFolder(true), "h16ui-pkg", "2.1.0");
        Directory.CreateDirectory(folder);
        File.WriteAllText(Path.Combine(folder, "manifest.yml"), "name: h16ui-pkg\nversion: 2.1.0\ndescription: Listed by the dialog\n");
        var sources = Rhino.ApplicationSettings.PackageManagerSettings.Sources;
        Rhino.ApplicationSettings.PackageManagerSettings.Sources = "https://packages.invalid";
        try
        {
          // The dialog shows itself from its constructor; on the headless platform it closes at once.
          var type = typeof(global::Commands.Commands.PointCommand).Assembly.GetType("Commands.UI.PackageManager");
          var dialog = (Eto.Forms.Dialog)Activator.CreateInstance(type, Rhino.PersistentSettings.RhinoAppSettings, null, true);
          object Get(object o, string name) => o.GetType().GetProperty(name).GetValue(o);
          var installed = (System.Collections.IEnumerable)Get(dialog.DataContext, "InstalledPackagesFilterCollection");
          // The installed list is polled up to 100 times at 100 ms, about 10 seconds, until it
          // holds any item.
          for (int i = 0; i < 100 && !installed.Cast<object>().Any(); i++)
            System.Threading.Thread.Sleep(100);

          var package = Assert.Single(installed.Cast<object>(), p => (string)Get(p, "Name") == "h16ui-pkg");
          Assert.Equal("2.1.0", Get(package, "Version"));
          Assert.Equal("Listed by the dialog", Get(package, "Description"));
        }
        finally
        {
          Rhino.ApplicationSettings.PackageManagerSettings.Sources = sources;
          // Deleting the parent of the version folder removes the package's name folder with it.
          Directory.Delete(Path.GetDirectoryName(folder), true);
        }
      }
    }
  }
}
