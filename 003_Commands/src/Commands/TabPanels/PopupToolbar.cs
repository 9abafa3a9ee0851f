namespace Commands.Commands.TabPanels;

using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Runtime;
using Rhino.UI;

/// <summary>
/// This command makes the named toolbar pop up.
/// </summary>
[CommandStyle(Style.Transparent)]
public class PopupToolbar : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    get { return LOC.COMMANDNAME(nameof(PopupToolbar)); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    string toolbarName = string.Empty;
    // The name prompt accepts an empty answer, which is handled by the blank check below.
    var getResult = RhinoGet.GetString(Localization.LocalizeString("Name of toolbar to open", this, 2559), true, ref toolbarName);
    if (getResult != Result.Success)
      return getResult;

    if (string.IsNullOrWhiteSpace(toolbarName))
      return Result.Nothing;

    // During a point or object pick, focus is given to the toolbar so it stays visible while the
    // mouse moves.
    if (RhinoGet.InGetPoint(doc) || RhinoGet.InGetObject(doc))
      // If we are in Rhino dynamic drawing mode, set the toolbar focus so
      // that we can see the toolbar as we move the mouse around.
      UnsafeNativeMethods.RHC_RhSetToolbarHasFocusInGet();

    using (NamedParametersEventArgs eventArgs = new NamedParametersEventArgs())
    {
      eventArgs.Set("toolBarName", toolbarName);
      // Serial number 0 stands for no document.
      eventArgs.Set("docSN", doc?.RuntimeSerialNumber ?? 0);

      // The popup happens through a named callback, so this command does not depend on the UI
      // assembly that handles it.
      HostUtils.ExecuteNamedCallback("Rhino.UI.Internal.NamedCallbacks.PopUpToolBar", eventArgs);
    }

    return Result.Success;
  }
}
