/*
 * Base classes for code editors. An EditContext holds a Code object and an optional language
 * support. Text changes from the control enter through ControlContentChanged, which updates
 * Code.Text and restarts a 500 ms timer; when the timer fires, diagnostics run in the background.
 * Options and Theme merge incoming values with |= and pass only changed settings to the abstract
 * setters that the concrete control implements. EditorSupport<TCode> and Editor<TCode> receive
 * untyped Code through their interface members and route it to typed overloads, throwing
 * CodeTypeException when the code is of another type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Text;
using Timer = System.Timers.Timer;

#pragma warning disable 618

namespace Rhino.Runtime.Code.Editing
{
  public abstract class EditContext<TControl> : IEditContext<TControl>
  {
    /// <summary>
    /// Created only when the support reports diagnostics capability; otherwise it stays null, and
    /// WithReset_UpdateCodeText checks for that.
    /// </summary>
    readonly Timer _diagTimer;
    /// <summary>
    /// Guards the replacement of _diagToken, so that a new diagnose call cancels and disposes the
    /// previous source before installing its own.
    /// </summary>
    readonly object _tokensLock = new object();
    CancellationTokenSource _diagToken;
    EditContextOptions _options;
    EditorTheme _theme;

    public Code Code { get; }

    #region IEditContext<TControl>

    /// <inheritdoc />
    public abstract EditorIdentity Id { get; }

    public IEditorSupport Support { get; }

    /// <inheritdoc />
    public abstract event EventHandler<EditorContextMenuEventArgs> ContextMenu;

    /// <inheritdoc />
    public abstract TControl Control { get; }

    /// <inheritdoc />
    public abstract void SetText(string text);

    /// <inheritdoc />
    public abstract void Goto(TextPosition position);

    /// <inheritdoc />
    public abstract void SetReadOnly(bool readOnly);

    /// <inheritdoc />
    public abstract void Find(CodeSearchCriteria criteria);

    /// <inheritdoc />
    public abstract void ClearFind();

    /// <inheritdoc />
    public abstract void SetAppearance(Display.Appearance appearance);

    /// <inheritdoc />
    public abstract void SetFont(Display.Font font);

    /// <inheritdoc />
    public abstract void SetWhiteSpaces(bool whitespaces);

    /// <inheritdoc />
    public abstract void SetMiniMap(bool minimap);

    /// <inheritdoc />
    public event EventHandler<EditorContextOpenCodeArgs> OpenCode;

    /// <inheritdoc />
    public abstract void Break(int lineNumber);

    /// <inheritdoc />
    public abstract void BreakWithException(int lineNumber, string message, string description);

    /// <inheritdoc />
    public abstract void ClearBreak(int lineNumber);

    /// <inheritdoc />
    public abstract void ClearBreak();

    /// <summary>
    /// The Options and Theme assignments go through their setters, which call the abstract
    /// SetWhiteSpaces, SetMiniMap, SetAppearance and SetFont. Derived overrides therefore run
    /// before the derived constructor body, so they must not depend on fields that body sets.
    /// </summary>
    public EditContext(Code code, IEditorSupport support, EditContextOptions options, EditorTheme theme)
    {
      Code = code;
      Support = support;
      // The options are merged into the default _options. If Diagnostics ends up differing from
      // the default, a background diagnose starts immediately; it does nothing useful until
      // Support is assigned and supports diagnostics.
      Options |= options;
      Theme |= theme;

      if (Support != null)
      {
        // Initialize runs once here, and Dispose calls Shutdown as its counterpart.
        Support.Initialize();
        if (Support is { Capabilities.Diagnostics: true })
        {
          _diagTimer = new Timer(500);
          _diagTimer.Elapsed += OnDelayedEditElapsed;
        }
      }
    }

    /// <summary>
    /// The timer raises Elapsed on a thread-pool thread. Stopping it first makes each countdown
    /// fire once, and the diagnose result is discarded because DiagnoseAsync stores it in
    /// Code.Diagnostics itself.
    /// </summary>
    void OnDelayedEditElapsed(object sender, System.Timers.ElapsedEventArgs e)
    {
      _diagTimer.Stop();
      _ = DiagnoseAsync();
    }

    protected void ControlContentChanged(TextPatch cc) { WithReset_UpdateCodeText(() => Code.Text.Patch(cc)); }
    protected void ControlContentChanged(string text) { WithReset_UpdateCodeText(() => Code.Text.Set(text)); }

    /// <summary>
    /// Stopping before the change and starting after it restarts the 500 ms countdown on every
    /// edit, so diagnostics run only after a pause. For example, edits at 0, 200 and 400 ms give a
    /// single diagnose at about 900 ms.
    /// </summary>
    void WithReset_UpdateCodeText(Action changeCode)
    {
      if (_diagTimer != null)
      {
        _diagTimer.Stop();
        changeCode();
        _diagTimer.Start();
      }
      else
      {
        changeCode();
      }
    }

    #region Options
    /// <inheritdoc />
    public EditContextOptions Options
    {
      get => _options;
      set
      {
        // A snapshot of the old options, taken with the copy constructor, so each setting can be
        // compared after the merge.
        var old = new EditContextOptions(_options);
        _options |= value;

        // Only settings that are non-null after the merge and differ from the snapshot reach the
        // control. This way, assigning the same options again makes no calls.
        if (_options.WhiteSpaces is { } whiteSpaces && whiteSpaces != old.WhiteSpaces) SetWhiteSpaces(whiteSpaces);
        if (_options.MiniMap is { } miniMap && miniMap != old.MiniMap) SetMiniMap(miniMap);
        // Runs on the thread pool and is not awaited, so the setter returns before diagnostics
        // finish.
        if (_options.Diagnostics is { } diagnostics && diagnostics != old.Diagnostics) _ = Task.Run(() => DiagnoseAsync());
      }
    }
    #endregion

    #region Theme
    /// <inheritdoc />
    public EditorTheme Theme
    {
      get => _theme;
      set
      {
        // Follows the same snapshot, merge and compare steps as Options, for appearance and font.
        var old = new EditorTheme(_theme);
        _theme |= value;

        if (_theme.Appearance is { } appearance && appearance != old.Appearance) SetAppearance(appearance);
        if (_theme.Font is { } font && font != old.Font) SetFont(font);
      }
    }
    #endregion
    #endregion

    #region IEditorSupport Access
    /// <inheritdoc cref="IEditorSupport.Diagnose" />
    public virtual async Task<IEnumerable<Diagnostic>> DiagnoseAsync() => await DiagnoseAsync(Options.DiagnoseOptions);

    /// <inheritdoc />
    public virtual async Task<IEnumerable<Diagnostic>> DiagnoseAsync(EditContextDiagnoseOptions options)
    {
      // Returned unchanged, as an empty list, when diagnostics are off, the support lacks the
      // capability, or Support.Diagnose throws.
      IEnumerable<Diagnostic> diags = new List<Diagnostic>();
      var runCond = Options.Diagnostics == true && Support is { Capabilities.Diagnostics: true };

      if (runCond)
      {
        lock (_tokensLock)
        {
          // Each call cancels the run before it. A cancelled run skips the IsCancellationRequested
          // check below, so it does not overwrite Code.Diagnostics with stale results.
          _diagToken?.Cancel();
          _diagToken?.Dispose();
          _diagToken = new CancellationTokenSource();
        }

        await Task.Run(() =>
        {
          var lastDiagToken = _diagToken;

          try
          {
            diags = Support.Diagnose(Code, options, _diagToken.Token);
            if (!lastDiagToken.IsCancellationRequested) Code.Diagnostics.Set(diags);
          }
          catch (Exception e)
          {
            // Exceptions are logged and swallowed, so callers still receive the empty list.
            RhinoCode.Logger.Error("Error calling diagnose on language support | " + e.Message + "\n" + e.StackTrace);
          }
        }, _diagToken.Token);
      }
      else if (Code.Diagnostics.Any())
      {
        // When diagnostics are disabled or unsupported, entries left from earlier runs are
        // removed.
        Code.Diagnostics.Clear();
      }

      return diags;
    }

    /// <inheritdoc cref="IEditorSupport.Format" />
    public virtual async Task<string> FormatAsync() => await FormatAsync(Options.FormatOptions);

    /// <inheritdoc />
    public virtual async Task<string> FormatAsync(EditContextFormatOptions options)
    {
      // Stays null when formatting is off, unsupported, or Format throws, and null tells the
      // caller that nothing changed.
      string formattedCode = null;
      var runCond = Options.Formatting == true && Support is { Capabilities.Formatting: true };
      if (runCond)
      {
        await Task.Run(() =>
        {
          try
          {
            // Formatting receives the default token, so it cannot be cancelled.
            formattedCode = Support.Format(Code, options, default);
          }
          catch (Exception e)
          {
            RhinoCode.Logger.Error("Error calling format on language support | " + e.Message + "\n" + e.StackTrace);
          }
        });
        // The text is replaced directly in Code.Text, not through ControlContentChanged, so this
        // change does not restart the diagnostics timer.
        if (formattedCode != null)
          Code.Text.Set(formattedCode);
      }

      return formattedCode;
    }

    /// <inheritdoc />
    public virtual async Task<IEnumerable<string>> HoverAsync(int position)
    {
      // Always returns an empty list and never calls Support.Hover.
      return new List<string>();
    }

    /// <inheritdoc />
    public virtual async Task<IEnumerable<string>> CompleteAsync(int position)
    {
      // Empty when completion is off or unsupported, or when Complete throws.
      var completions = new List<string>();
      var runCond = Options.Completion == true && Support is { Capabilities.Completion: true };
      if (runCond)
      {
        await Task.Run(() =>
        {
          try
          {
            // If the support returns null, the null-conditional makes completions null, and that
            // null is returned.
            completions = Support.Complete(Code, position)?.ToList();
          }
          catch (Exception e)
          {
            RhinoCode.Logger.Error($"Error calling autocomplete on language support | {e}");
          }
        });
      }

      return completions;
    }
    #endregion

    /// <summary>
    /// These let derived controls raise OpenCode, passing either ready-made arguments or a template
    /// to wrap.
    /// </summary>
    protected void OnOpenCode(EditorContextOpenCodeArgs args) => OpenCode?.Invoke(this, args);
    protected void OnOpenCode(Template template) => OpenCode?.Invoke(this, new EditorContextOpenCodeArgs(template));

    #region IDisposable
    public void Dispose()
    {
      // The support is shut down before the derived cleanup in Dispose(bool) runs.
      if (Support != null) Support.Shutdown();
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) { }
    #endregion
  }

  public abstract class Editor : IEditor
  {
    /// <inheritdoc />
    public abstract EditorIdentity Id { get; }
    public abstract Type[] GetContextTypes();

    public abstract IEditContext<TControl> CreateContext<TControl>(Code code, IEditorSupport support, EditContextOptions options, EditorTheme theme);
  }

  public abstract class EditorSupport<TCode> : IEditorSupport<TCode>
    where TCode: Code
  {
    /// <inheritdoc />
    public abstract EditorSupportCapabilities Capabilities { get; }

    #region Diagnostics
    /// <summary>
    /// An explicit interface implementation that checks the capability flag first, throwing
    /// NotImplementedException when it is off. It then requires the code to be a TCode before
    /// calling the typed overload that derived classes override.
    /// </summary>
    IEnumerable<Diagnostic> IEditorSupport.Diagnose(Code code, EditContextDiagnoseOptions options, CancellationToken token)
    {
      if (!Capabilities.Diagnostics)
        throw new NotImplementedException();

      return code is TCode c ? Diagnose(c, options, token) : throw new CodeTypeException(typeof(TCode));
    }

    /// <inheritdoc />
    public virtual IEnumerable<Diagnostic> Diagnose(TCode code, EditContextDiagnoseOptions options, CancellationToken token)
    {
      // Reached only if a derived class enables the capability without overriding this method.
      throw new NotImplementedException();
    }
    #endregion

    #region Formatting
    /// <inheritdoc />
    string IEditorSupport.Format(Code code, EditContextFormatOptions options, CancellationToken token)
    {
      if (!Capabilities.Formatting)
        throw new NotImplementedException();

      return code is TCode c ? Format(c, options, token) : throw new CodeTypeException(typeof(TCode));
    }

    ///<inheritdoc />
    public virtual string Format(TCode code, EditContextFormatOptions options, CancellationToken token)
    {
      throw new NotImplementedException();
    }
    #endregion

    #region Hover + Complete
    /// <inheritdoc />
    IEnumerable<string> IEditorSupport.Hover(Code code, int position)
    {
      if (!Capabilities.Hover)
        throw new NotImplementedException();

      return code is TCode c ? Hover(c, position) : throw new CodeTypeException(typeof(TCode));
    }

    /// <inheritdoc />
    public virtual IEnumerable<string> Hover(TCode code, int position)
    {
      throw new NotImplementedException();
    }

    /// <inheritdoc />
    IEnumerable<string> IEditorSupport.Complete(Code code, int position)
    {
      if (!Capabilities.Completion)
        throw new NotImplementedException();

      return code is TCode c ? Complete(c, position) : throw new CodeTypeException(typeof(TCode));
    }

    /// <inheritdoc />
    public virtual IEnumerable<string> Complete(TCode code, int position)
    {
      throw new NotImplementedException();
    }
    #endregion

    #region Other
    /// <inheritdoc />
    public EditorLibrary GetLibrary(string libraryName)
    {
      // The library is loaded by assembly name and wrapped by EditorLibrary.FromAssembly.
      var assembly = System.Reflection.Assembly.Load(libraryName);
      return assembly != null ? EditorLibrary.FromAssembly(assembly) : null;
    }
    #endregion

    /// <inheritdoc />
    public virtual void Initialize() { }
    /// <inheritdoc />
    public virtual void Shutdown() { }
  }

  public abstract class Editor<TCode> : IEditor<TCode> 
    where TCode: Code 
  {
    /// <inheritdoc />
    public abstract EditorIdentity Id { get; }
    public abstract Type[] GetContextTypes();

    public abstract IEditContext<TControl> CreateContext<TControl>(TCode code, IEditorSupport support, EditContextOptions options, EditorTheme theme);
    /// <summary>
    /// Lets callers that only know IEditor create a context; code of another type raises
    /// CodeTypeException.
    /// </summary>
    IEditContext<TControl> IEditor.CreateContext<TControl>(Code code, IEditorSupport support, EditContextOptions options, EditorTheme theme) 
      => code is TCode c ? CreateContext<TControl>(c, support, options, theme) : throw new CodeTypeException(typeof(TCode));
  }
}
