/*
 * Activates or deactivates the breakpoint selected in the console's breakpoints panel through the
 * active code's debug controls.
 */
using System.Linq;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleSelectedBreakpoints")]
internal sealed class ToggleSelectedBreakpoints : WithCodeCommand
{
  /// <summary>
  /// Also refreshes state when the debugger's breakpoints change, so enablement follows breakpoints
  /// being added or removed.
  /// </summary>
  public override StateScope StateScope { get; } = StateScope.AnyEditor |
    StateScope.CodeDebuggerBreakpointsChange;

  #region Initialization
  public ToggleSelectedBreakpoints()
  {
    Title = Localization.LocalizeString("Toggle Selected Breakpoints", 352);
    Description = Localization.LocalizeString("Toggle selected breakpoints", 353);
  }
  #endregion Initialization

  #region Methods
  public override void ExecuteWith(RCE rce)
  {
    if (rce.Console.Breakpoints.SelectedBreakpoint is { } breakpoint &&
      rce.ActiveState?.ActiveCode.Code is { HasDebugControls: true } code)
    {
      var controls = code.DebugControls;
      // An active breakpoint is deactivated and an inactive one activated, so repeated runs
      // alternate its state.
      if (breakpoint.IsActive) controls.Breakpoints.Deactivate(breakpoint);
      else controls.Breakpoints.Activate(breakpoint);
    }
  }

  public override void UpdateState(RCE rce)
  {
    if (rce.Console.Breakpoints.SelectedBreakpoint is not null &&
      rce.ActiveState.ActiveCode?.Code is { } code)
    {
      // Requires debug controls and at least one breakpoint that breaks in this code; no selection
      // or no active code disables it.
      Enabled = code.HasDebugControls &&
        code.DebugControls.Breakpoints.WhereBreaks(code).Any();
      return;
    }
    Enabled = false;
  }
  #endregion Methods
}
