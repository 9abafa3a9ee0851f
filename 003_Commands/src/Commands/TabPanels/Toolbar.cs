/*
 * Opens the toolbar options. Interactive runs show the RUI Explorer when the new toolbars are on
 * and a UI instance exists; otherwise they open the Toolbars options page by script. Scripted runs
 * use Toolbars9PageViewModel's script path, or the -Options command's Toolbars option when the new
 * toolbars are off.
 */
namespace Commands.Commands.TabPanels;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.OptionsPages;
using Rhino.UI.Internal.TabPanelDialogs.RuiExplorer;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

/// <summary>
/// This command shows the toolbar options.
/// </summary>
[CommandStyle(Style.ScriptRunner)]
public class Toolbar : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    get { return LOC.COMMANDNAME(nameof(Toolbar)); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    if (mode == RunMode.Interactive)
    {
      if (ToolbarSettings.UseNewToolbars && UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out UIInstance instance))
      {
        RuiExplorerDialog.OpenAt(instance).ShowModal(RhinoEtoApp.MainWindowForDocument(doc));
        return Result.Success;
      }
      NewToolBarTabPanelCollectionItem.InformCallum("You should be seeing the RUI Explorer, but you're not.");
      // Reached when the new toolbars are off or no UI instance was available. A diagnostic
      // message is reported first, then the legacy options page is opened by script.
      if (RhinoApp.RunScript(doc.RuntimeSerialNumber, "_NoEcho ! _OptionsPage _Toolbars", true))
        return Result.Success;
    }
    else
    {
      if (ToolbarSettings.UseNewToolbars)
      {
        new Toolbars9PageViewModel(doc).RunScript();
        return Result.Success;
      }
      NewToolBarTabPanelCollectionItem.InformCallum("You should be seeing the new Headless Toolbar, but you're not.");
      if (RhinoApp.RunScript(doc.RuntimeSerialNumber, "_NoEcho ! _-Options _Toolbars", true))
        return Result.Success;
    }
    // Reached only when the fallback script in either branch returns false.
    return Result.Cancel;
  }
}
