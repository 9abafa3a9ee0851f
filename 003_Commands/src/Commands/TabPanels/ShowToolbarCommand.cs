/*
 * Lets the user pick a toolbar, through a browser dialog in interactive runs or a scripted prompt
 * otherwise, and shows it with ToolBarFileController.ShowToolBar. The outcome is reported on the
 * command line.
 */
namespace Commands.Commands.TabPanels;

using System;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;

/// <summary>
/// This command shows a selected toolbar.
/// </summary>
public class ShowToolbarCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    get { return LOC.COMMANDNAME("ShowToolBar"); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    ToolBarController? toolbar = null;
    // The picker must return Success and a non-null toolbar; otherwise nothing is shown and
    // nothing is printed.
    if ((mode == RunMode.Interactive
      ? ToolBarBrowser.Show(RhinoEtoApp.MainWindow, Localization.LocalizeString("Select Toolbar to Show", 2571), Guid.Empty, Guid.Empty, out toolbar)
      : ToolBarBrowser.RunScript(doc, out toolbar)) == Result.Success && toolbar is not null)
    {
      TabPanelCollection? collection = ToolBarFileController.ShowToolBar(doc, toolbar.FileId, toolbar.Id);
      if (collection is null)
        RhinoApp.WriteLine(Localization.LocalizeString("Error showing toolbar '{0}'", this, 2405), toolbar.NameWithAlias ?? string.Empty);
      else
        RhinoApp.WriteLine(Localization.LocalizeString("Toolbar '{0}' shown in container '{1}'", this, 2406), toolbar.NameWithAlias ?? string.Empty, collection.Name ?? string.Empty);
    }

    // Success is returned even when nothing was picked or showing the toolbar failed; failure
    // shows up only as a message.
    return Result.Success;
  }
}
