/*
 * Shared helper for the sidebar toggle commands: finds the document's dock site at the given
 * location and flips its AutoHide setting. It returns Failure for a null document, the none
 * location or a missing sidebar.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Commands.Commands.TabPanels;

internal static class ToggleSidebar
{
  public static Result RunCommand(RhinoDoc? doc, ControlBarDockLocation location)
  {
    if (doc is null || location == ControlBarDockLocation.none)
      return Result.Failure;

    var sidebar = TabPanelDockSites.FromDocument(doc)?.FromControlBarDockLocation(location);
    if (sidebar is null)
      return Result.Failure;

    sidebar.AutoHide = !sidebar.AutoHide;
    return Result.Success;
  }
}
