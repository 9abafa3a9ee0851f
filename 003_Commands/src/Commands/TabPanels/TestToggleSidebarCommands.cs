using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Commands.Commands.TabPanels;

/// <summary>
/// This command toggles the display of the right sidebar.
/// </summary>
[CommandStyle(Style.DoNotRepeat)]
public class TestToggleRightSidebarCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // The "Test" prefix and "Command" suffix are stripped, so the command name is
    // "ToggleRightSidebar".
    get { return LOC.COMMANDNAME(nameof(TestToggleRightSidebarCommand).Replace("TestT", "T").Replace("Command", "")); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    return ToggleSidebar.RunCommand(doc, ControlBarDockLocation.right);
  }
}

/// <summary>
/// This command toggles the display of the left sidebar.
/// </summary>
[CommandStyle(Style.DoNotRepeat)]
public class TestToggleLeftSidebarCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // The name is built the same way as for the right sidebar, giving "ToggleLeftSidebar".
    get { return LOC.COMMANDNAME(nameof(TestToggleLeftSidebarCommand).Replace("TestT", "T").Replace("Command", "")); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    return ToggleSidebar.RunCommand(doc, ControlBarDockLocation.left);
  }
}

/// <summary>
/// This command toggles the display of the top sidebar.
/// </summary>
[CommandStyle(Style.Hidden | Style.DoNotRepeat)]
public class TestToggleTopSidebarCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // This hidden command keeps its full test name and is not localized, unlike the left and right
    // ones.
    get { return "TestToggleTopSidebar"; }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    return ToggleSidebar.RunCommand(doc, ControlBarDockLocation.top);
  }
}

/// <summary>
/// This command toggles the display of the bottom sidebar.
/// </summary>
[CommandStyle(Style.Hidden | Style.DoNotRepeat)]
public class TestToggleBottomSidebarCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // Like the top sidebar command, this name is fixed and not localized.
    get { return "TestToggleBottomSidebar"; }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    return ToggleSidebar.RunCommand(doc, ControlBarDockLocation.bottom);
  }
}
