/*
 * Base class for an editor bound to one Code, where subclasses supply the control and every text,
 * search, fold and breakpoint operation. Diagnose and format run the language support off the
 * calling thread through Task.Run. They then write the result to both the Code and the control,
 * which keeps the two in step. Setting Options or Theme stores the value and then calls the
 * matching virtual hook, and the events are raised through protected helpers that subclasses call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Base for an edit context over one code: a control shows the text; diagnose and format go
  /// through the code's language support when it offers them and the options turn them on.
  /// </summary>
  public abstract class CodeEditContext<TControl> : ICodeEditContext<TControl>
  {
    EditorOptions _options;
    EditorTheme _theme;

    protected CodeEditContext(EditorIdentity id, Code code, EditorOptions options, EditorTheme theme)
    {
      Id = id;
      Code = code;
      _options = options;
      _theme = theme;
    }

    public EditorIdentity Id { get; }
    public Code Code { get; }
    public abstract TControl Control { get; }

    public EditorOptions Options
    {
      get => _options;
      // The hook runs on every set, even when the new value equals the old one.
      set { _options = value; OnOptionsChanged(); }
    }

    public EditorTheme Theme
    {
      get => _theme;
      set { _theme = value; OnThemeChanged(); }
    }

    protected virtual void OnOptionsChanged() { }
    protected virtual void OnThemeChanged() { }

    public event EditContextHandler<EditorContextMenuEventArgs> ContextMenu;
    public event EditContextHandler<EditorContextOpenCodeArgs> OpenCode;
    public event EditContextHandler<EditorContextErrorExpandedArgs> ErrorExpanded;

    protected void OnContextMenu(EditorContextMenuEventArgs args) => ContextMenu?.Invoke(this, args);
    protected void OnOpenCode(Template template) => OpenCode?.Invoke(this, new EditorContextOpenCodeArgs(template));
    protected void OnErrorExpanded(EditorContextErrorExpandedArgs args) => ErrorExpanded?.Invoke(this, args);

    public abstract void SetText(string text);
    public abstract void Goto(TextPosition position);
    public abstract TextPosition GetPosition();
    public abstract string GetSelected();
    public abstract void TransformSelectedToCase(TextCasing casing);
    public abstract void SetReadOnly(bool readOnly);
    public abstract void Find(TextSearchCriteria criteria);
    public abstract void GotoFind(TextPosition position);
    public abstract void ClearFind();
    public abstract void SetDiagnostics(IEnumerable<Diagnostic> diagnostics);
    public abstract void SetBreakpoints(IEnumerable<Execution.Debugging.DebugBreakpoint> breakpoints);
    public abstract void Break(int lineNumber);
    public abstract void BreakWithException(int lineNumber, string message, string description);
    public abstract void ClearBreak(int lineNumber);
    public abstract void ClearBreak();
    public abstract void FoldAll();
    public abstract void UnfoldAll();
    public abstract void FoldLevel(int level);
    public abstract void UnfoldLevel(int level);
    public abstract void FoldRegions();
    public abstract void UnfoldRegions();

    /// <summary>
    /// Read from the code's language on each access rather than cached; a null support sends
    /// diagnose and format down their off paths.
    /// </summary>
    ISupport Support => Code.Language.Support;

    /// <summary>
    /// Uses the diagnose options held in the current editor options.
    /// </summary>
    public Task<IEnumerable<Diagnostic>> DiagnoseAsync() => DiagnoseAsync(Options.DiagnoseOptions);

    /// <summary>
    /// Diagnoses the code and shows the result; with diagnostics off or unsupported, clears them.
    /// </summary>
    public async Task<IEnumerable<Diagnostic>> DiagnoseAsync(DiagnoseOptions options)
    {
      IEnumerable<Diagnostic> diagnostics = Enumerable.Empty<Diagnostic>();
      // Diagnosing needs the option on, a support present and its diagnose capability; otherwise
      // the empty sequence is applied below.
      if (Options.Diagnostics == true && Support is { } support && support.Capabilities.CanDiagnose)
      {
        try
        {
          // ToList enumerates the support's result inside the task, so the work runs off the
          // calling thread and not later, when the caller enumerates.
          diagnostics = await Task.Run(() => support.Diagnose(SupportRequest.Empty, Code, options).ToList());
        }
        catch (Exception e)
        {
          // A failing support is logged, and the empty result is then applied, so stale
          // diagnostics are cleared.
          RhinoCode.Logger.Error($"Error calling diagnose on language support | {e}");
        }
      }
      // Both the code's set and the control are updated even when the result is empty, so turning
      // diagnostics off clears them from both.
      Code.Diagnostics.Set(diagnostics);
      SetDiagnostics(diagnostics);
      return diagnostics;
    }

    public Task<string> FormatAsync() => FormatAsync(Options.FormatOptions);

    /// <summary>
    /// Formats the code and shows the formatted text; null when formatting is off, unsupported or
    /// fails.
    /// </summary>
    public async Task<string> FormatAsync(FormatOptions options)
    {
      // Unlike diagnose, formatting that is off or unsupported leaves the text untouched and
      // returns null.
      if (Options.Formatting != true || Support is not { } support || !support.Capabilities.CanFormat)
        return null;
      try
      {
        var formatted = await Task.Run(() => support.Format(SupportRequest.Empty, Code, options));
        // A null result from the support leaves the code and the control unchanged but is still
        // returned.
        if (formatted is not null)
        {
          // The code's text is updated before the control's text.
          Code.Text.Set(formatted);
          SetText(formatted);
        }
        return formatted;
      }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error calling format on language support | {e}");
        return null;
      }
    }

    public void Dispose()
    {
      Dispose(true);
      // The standard dispose pattern: subclasses override Dispose(bool) to release what they hold.
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) { }
  }
}
