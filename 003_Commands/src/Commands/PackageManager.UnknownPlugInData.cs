using System;
using System.Linq;
using System.Threading.Tasks;
using Rhino;
using Yak;

namespace Commands.Commands
{
  static partial class PackageManager
  {
    /// <summary>Plug-in ids (as strings) the package manager is not to look up again when a file holds their data.</summary>
    const string UnknownUserDataBlockListKey = "UnknownUserDataBlockList";

    /// <summary>
    /// Hooks the host's event for document data that no loaded plug-in reads, so the package
    /// manager can name the package that provides the plug-in; once per session.
    /// </summary>
    public static void RegisterUnknownPlugInDataEventHandler()
    {
      RhinoDoc.UnknownPlugInData -= OnUnknownPlugInData;
      RhinoDoc.UnknownPlugInData += OnUnknownPlugInData;
    }

    static void OnUnknownPlugInData(object sender, UnknownPlugInDataEventArgs e)
    {
      var settings = CommandsPlugIn.Instance?.CommandSettings("PackageManager");
      var blocked = settings?.GetStringList(UnknownUserDataBlockListKey, new string[0]) ?? new string[0];
      if (blocked.Contains(e.PlugInId.ToString(), StringComparer.OrdinalIgnoreCase))
        return;
      _ = ReportPackageForPlugInAsync(e.PlugInId);
    }

    /// <summary>Looks the plug-in id up on the package sources and names the packages that provide it.</summary>
    static async Task ReportPackageForPlugInAsync(Guid plugInId)
    {
      Package[] found;
      try
      {
        found = await CreateYakClient("rhino").Search(plugInId.ToString());
      }
      catch (YakException)
      {
        found = new Package[0];
      }
      if (found.Length == 0)
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("This file holds data of a plug-in that is not loaded ({0}); no package provides it.", 1497), plugInId);
      else
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("This file holds data of a plug-in that is not loaded ({0}); the package {1} provides it: install it with the PackageManager command.", 1498), plugInId, string.Join(", ", found.Select(p => p.Name)));
    }
  }
}
