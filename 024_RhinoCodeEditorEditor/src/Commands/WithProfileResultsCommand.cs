/*
 * Base for commands needing profiler results: when the active code has a profiler, it stays
 * enabled only if at least one run has been recorded.
 */
namespace RhinoCodeEditor.Editor.Commands;

internal abstract class WithProfileResultsCommand : WithCodeCommand
{
  #region Methods

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    if (rce.ActiveState.ActiveCode?.Code is { HasProfiler: true } code)
      Enabled &= code.Profiler.Results.GetRunCount() > 0;
  }

  #endregion Methods
}
