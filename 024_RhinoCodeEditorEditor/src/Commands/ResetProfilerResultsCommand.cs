/*
 * Clears the active code's profiler data; the WithProfileResultsCommand base enables it only once
 * profiler results record a run.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.resetProfilerResults")]
internal sealed class ResetProfilerResultsCommand : WithProfileResultsCommand
{
  #region Initialization

  public ResetProfilerResultsCommand()
  {
    Title = Localization.LocalizeString("Reset Profiler", 367);
    Description = Localization.LocalizeString("Reset profiler data", 368);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    // No active code, or code without a profiler, makes the command do nothing.
    if (rce.ActiveState.ActiveCode?.Code is { HasProfiler: true } code)
      code.Profiler.Reset();
  }

  #endregion Methods
}
