/*
 * Base for console tray toggles tied to one diagnostic severity: enabled only while the active
 * code has diagnostics, highlighted when any has that severity.
 */
using System.Linq;
using Rhino.Runtime.Code.Diagnostics;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

internal abstract class ConsoleDiagsTrayToggleCommand : ConsoleTrayToggleCommand
{
  public DiagnosticSeverity Severity { get; }

  public ConsoleDiagsTrayToggleCommand(ConsoleTray tray, DiagnosticSeverity severity) : base(tray) => Severity = severity;

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    if (rce.ActiveState.ActiveCode is { } editor)
    {
      Enabled &= editor.Code.Diagnostics.Any();
      Highlighted = editor.Code.Diagnostics.Any(Severity);
    }
  }
}
