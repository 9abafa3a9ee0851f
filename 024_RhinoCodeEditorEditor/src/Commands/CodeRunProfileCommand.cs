/*
 * Profiles the active script, either by running a bound command or by profiling it directly,
 * synchronously or asynchronously. ExecuteWith builds a profile context from the active code
 * editor, stops early when the profiler has no queries or restoring the code fails, and only then
 * runs. UpdateState narrows enablement to code that can profile and swaps the title and tooltip
 * between the plain and async texts.
 */
using System;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.UI;
using RhinoCodeEditor.Commands;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.profileCode", null, Eto.Forms.Keys.Control | Eto.Forms.Keys.Shift | Eto.Forms.Keys.R)]
[Attributes.DeactivatedCommand]
internal sealed class CodeRunProfileCommand : WithCodeExecutableCommand
{
  readonly string _title = Localization.LocalizeString("Profile", 31);
  readonly string _description = Localization.LocalizeString("Profile active script", 32);
  readonly string _titleAsync = Localization.LocalizeString("Profile (Async)", 33);
  readonly string _descriptionAsync = Localization.LocalizeString("Profile active script asynchronously", 34);

  #region Properties

  public override StateScope StateScope { get; } = StateScope.AnyEditor |
      StateScope.CodeTextChange | StateScope.CodeProfilerChange;

  #endregion Properties

  #region Initialization

  public CodeRunProfileCommand()
  {
    Title = _title;
    Description = _description;
  }

  #endregion Initialization

  #region Methods

  /// <summary>
  /// Because this is async void, callers cannot await it or catch its failures; the outer try logs
  /// them and reports them through NotifyError instead.
  /// </summary>
  public override async void ExecuteWith(RCE rce)
  {
    if (rce.ActiveState.ActiveCode is not { } editor)
      return;

    try
    {
      // The context is disposed when the method leaves, including after each early return below.
      using var ctx = ProfileCodeContext.CreateContext(rce, editor);

      // An empty query set ends the command without restoring or running anything.
      if (!ctx.Code.Profiler.Queries.Any())
        return;

      // Restoring is told whether a bound command will run; a false result ends the command here.
      if (!await ctx.RestoreCodeAsync(HasBoundCommand))
        return;

      if (HasBoundCommand)
      {
        // A failing bound command is logged with its own message and never reaches the outer
        // handler; direct profiling is skipped either way.
        try
        {
          BoundCommand.ExecuteWithArgs(rce, new CommandArgs());
        }
        catch (Exception ex)
        {
          RhinoCode.Logger.Error($"Error profiling code on bound command | {ex}");
          rce.NotifyError(Localization.LocalizeString("Error profiling script", 307));
        }
        return;
      }

      if (ctx.IsAsync) await ctx.ProfileCodeAsync();
      else ctx.ProfileCode();
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error profiling code | {ex}");
      rce.NotifyError(Localization.LocalizeString("Error profiling script", 306));
    }
  }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // With no active code, Enabled, Title and ToolTip keep whatever the base and earlier calls
    // left.
    if (rce.ActiveState.ActiveCode?.Code is { } code)
    {
      Enabled &= code.CanProfile;
      // When the async check gives no answer, false is used, which selects the plain title and
      // tooltip.
      if (code.CheckAsync().IsAsyncOrDefault(false))
      {
        Title = _titleAsync;
        ToolTip = _descriptionAsync;
      }
      else
      {
        Title = _title;
        ToolTip = _description;
      }
    }
  }

  #endregion Methods
}
