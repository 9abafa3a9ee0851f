/*
 * Holds the widget-independent part of a code editor bound to one Code object, and leaves drawing
 * and text handling to subclasses through abstract members. SetOptions and SetTheme compare new
 * settings with the previous ones and call only the hooks whose values changed. Diagnose, format,
 * hover, completion, signature and resolve requests all follow one path: check the language
 * support's capabilities and the matching option, build a request with CreateSupportRequest, run
 * the support call on the thread pool, log any exception, and use the result only if it succeeded
 * and its token was not cancelled. Each feature draws its tokens from its own AutoTokenSource, and
 * Dispose releases all six sources.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing;

public abstract class TextEditor<TWidget, TCode> : ITextEditor where TWidget : class where TCode : Code
{

    // Members

    protected EditorOptions m_options;
    /// <summary>
    /// Replaced as a whole by SetTheme; the previous value is kept only long enough to work out
    /// which theme hooks to call.
    /// </summary>
    protected EditorTheme m_theme;
    protected readonly bool m_hasSupport;
    /// <summary>
    /// Read once from the code's language in the constructor, together with m_hasSupport. Every
    /// feature method tests m_hasSupport first, which is why the later m_support! dereferences
    /// can't hit null.
    /// </summary>
    protected readonly ISupport? m_support;
    /// <summary>
    /// Separate token sources for each feature, so a diagnose request and a hover request never
    /// share a token. Each public entry point takes a new token with NextToken.
    /// </summary>
    protected readonly AutoTokenSource m_diagTask = new();
    protected readonly AutoTokenSource m_formatTask = new();
    protected readonly AutoTokenSource m_hoverTask = new();
    protected readonly AutoTokenSource m_completeTask = new();
    protected readonly AutoTokenSource m_completeSigTask = new();
    protected readonly AutoTokenSource m_resolveTask = new();

    // Code

    Code ITextEditor.Code => Code;
    public TCode Code { get; }

    /// <summary>
    /// Stores the initial options and theme as they are, without calling any Set hooks. Those hooks
    /// run only when SetOptions or SetTheme later sees a change.
    /// </summary>
    public TextEditor(TCode code, EditorOptions options, EditorTheme theme)
    {
        Code = code;
        m_options = options;
        m_theme = theme;
        m_support = Code.Language.Support;
        m_hasSupport = (m_support != null);
    }

    /// <summary>
    /// Returns null when the concrete widget is not a TW, rather than throwing.
    /// </summary>
    TW? ITextEditor.GetWidget<TW>() where TW : class => GetWidget() as TW;
    public abstract TWidget GetWidget();


    // Events

    public event TextEditorHandler<TextEditorMenuArgs>? ContextMenu;
    public event TextEditorHandler<TextEditorOpenCodeArgs>? OpenCode;
    public event TextEditorHandler? ErrorClicked;
    public event TextEditorHandler? ErrorCleared;


    // Methods

    public async Task SetOptions(EditorOptions options)
    {
        // The old options are kept so that each setting can be compared. The new object is stored
        // before any hook runs, so hooks that read m_options already see the new values.
        var prevOpts = m_options;
        m_options = options;

        // A null option means "leave as is": nothing is called even if the previous value was set.
        // For example, a previous TabSize of 4 with a new TabSize of null or 4 makes no call,
        // while a new value of 8 calls SetTabSize(8). The hooks are awaited one after another in
        // this order.
        if (m_options.LineNumbers is not null && m_options.LineNumbers != prevOpts.LineNumbers)
            await SetLineNumbers(m_options.LineNumbers.Value);

        if (m_options.WhiteSpaces is not null && m_options.WhiteSpaces != prevOpts.WhiteSpaces)
            await SetWhiteSpaces(m_options.WhiteSpaces.Value);

        if (m_options.WhiteSpaceIndent is not null && m_options.WhiteSpaceIndent != prevOpts.WhiteSpaceIndent)
            await SetWhiteSpaceIndents(m_options.WhiteSpaceIndent.Value);

        if (m_options.IndentationGuides is not null && m_options.IndentationGuides != prevOpts.IndentationGuides)
            await SetIndentationGuides(m_options.IndentationGuides.Value);

        if (m_options.MiniMap is not null && m_options.MiniMap != prevOpts.MiniMap)
            await SetMiniMap(m_options.MiniMap.Value);

        if (m_options.TabSize is not null && m_options.TabSize != prevOpts.TabSize)
            await SetTabSize(m_options.TabSize.Value);

        if (m_options.Ruler is not null && m_options.Ruler != prevOpts.Ruler)
            await SetRuler(m_options.Ruler.Value);

        if (m_options.Diagnostics is not null && m_options.Diagnostics != prevOpts.Diagnostics)
            await SetDiagnostics(m_options.Diagnostics.Value);

        if (m_options.Completion is not null && m_options.Completion != prevOpts.Completion)
            await SetCompletion(m_options.Completion.Value);

        // These option objects are not nullable, so any inequality with the previous object
        // triggers the matching virtual hook. The base hooks do nothing.
        if (m_options.DiagnoseOptions != prevOpts.DiagnoseOptions)
            await DiagnoseOptionsChanged();

        if (m_options.FormatOptions != prevOpts.FormatOptions)
            await FormatOptionsChanged();

        if (m_options.HoverOptions != prevOpts.HoverOptions)
            await HoverOptionsChanged();

        if (m_options.CompleteOptions != prevOpts.CompleteOptions)
            await CompleteOptionsChanged();

        if (m_options.CompleteSignatureOptions != prevOpts.CompleteSignatureOptions)
            await CompleteSignatureOptionsChanged();
    }

    public async Task SetTheme(EditorTheme theme)
    {
        // Snapshot of the current theme taken before it is replaced, so the comparisons below are
        // made against the old values.
        var prevTheme = new EditorTheme(m_theme);
        m_theme = theme;

        if (m_theme.Appearance is not null && prevTheme.Appearance != m_theme.Appearance)
            await SetAppearance(m_theme.Appearance.Value);

        if (m_theme.Font is not null && prevTheme.Font != m_theme.Font)
            await SetFont(m_theme.Font.Value);

        // The four error-related colours are combined into one flag. SetErrorColors therefore runs
        // once, however many of them changed, and it receives no arguments, so it reads the
        // colours from m_theme itself.
        var errorColors = (m_theme.BackgroundReadOnly is not null && prevTheme.BackgroundReadOnly != m_theme.BackgroundReadOnly)
            || (m_theme.ErrorMessage is not null && prevTheme.ErrorMessage != m_theme.ErrorMessage)
            || (m_theme.ErrorMarker is not null && prevTheme.ErrorMarker != m_theme.ErrorMarker)
            || (m_theme.ErrorLine is not null && prevTheme.ErrorLine != m_theme.ErrorLine);
        if (errorColors)
            await SetErrorColors();
    }


    // Language support

    protected bool CanDiagnose => m_hasSupport && m_support!.Capabilities.CanDiagnose;
    /// <summary>
    /// The null-forgiving operator is reached only after m_hasSupport is true, because &amp;&amp;
    /// stops evaluating at the first false.
    /// </summary>
    protected bool CanFormat => m_hasSupport && m_support!.Capabilities.CanFormat;
    protected bool CanHover => m_hasSupport && m_support!.Capabilities.CanHover;
    protected bool CanComplete => m_hasSupport && m_support!.Capabilities.CanComplete;

    public Task Diagnose()
    {
        // Uses the options stored in m_options; the overload below lets the caller supply other
        // diagnose options for a single run.
        return DiagnoseAsync(m_options.DiagnoseOptions, m_diagTask.NextToken());
    }

    public Task Diagnose(DiagnoseOptions options)
    {
        return DiagnoseAsync(options, m_diagTask.NextToken());
    }

    protected virtual async Task DiagnoseAsync(DiagnoseOptions options, CancellationToken token)
    {
        // Throws when the feature is unsupported, even if diagnostics are turned off in the
        // options.
        if (!m_hasSupport || !m_support!.Capabilities.CanDiagnose)
            throw new LanguageFeatureNotSupportedException($"{Code.Language.Id} does not support diagnosing code");

        // A Diagnostics option of false or null takes the else branch, which removes any
        // diagnostics already on the code.
        if (m_options.Diagnostics == true)
        {
            var request = CreateSupportRequest();
            (bool Success, IEnumerable<Diagnostics.Diagnostic>? Result) = await Task.Run(() =>
            {
                // The support call runs on the thread pool. Any exception is logged and the lambda
                // returns default, which is (false, null), so Success becomes false and nothing is
                // applied.
                try
                {
                    return (true, m_support.Diagnose(request, Code, options));
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error calling diagnose on language support | {e.Message}\n{e.StackTrace}");
                }
                return default;
            });
            // A result that arrives after its token was cancelled is dropped, and the diagnostics
            // already on the code stay unchanged.
            if (Success && !token.IsCancellationRequested)
            {
                Code.Diagnostics.Set(Result!);
            }
        }
        else if (Code.Diagnostics.Any())
        {
            Code.Diagnostics.Clear();
        }
    }

    public Task Format()
    {
        return FormatAsync(m_options.FormatOptions, m_formatTask.NextToken());
    }

    public Task Format(FormatOptions options)
    {
        return FormatAsync(options, m_formatTask.NextToken());
    }

    protected virtual async Task FormatAsync(FormatOptions options, CancellationToken token)
    {
        if (!m_hasSupport || !m_support!.Capabilities.CanFormat)
            throw new LanguageFeatureNotSupportedException($"{Code.Language.Id} does not support formatting code");

        // Unlike diagnosing, turning formatting off leaves the text untouched; there is no else
        // branch.
        if (m_options.Formatting == true)
        {
            var request = CreateSupportRequest();
            (bool Success, string? Result) = await Task.Run(() =>
            {
                try
                {
                    return (true, m_support.Format(request, Code, options));
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error calling format on language support | {e.Message}\n{e.StackTrace}");
                }
                return default;
            });
            if (Success && !token.IsCancellationRequested)
            {
                // Replaces the whole text of the code with the formatted string returned by the
                // support.
                Code.Text.Set(Result!);
            }
        }
    }

    protected Task<IEnumerable<HoverInfo>> HoverAsync(int position)
    {
        return HoverAsync(position, m_hoverTask.NextToken());
    }

    /// <summary>
    /// Returns an empty sequence, not null, when hover is off, the support call throws, or the
    /// token has been cancelled. It still throws when the language cannot hover.
    /// </summary>
    protected virtual async Task<IEnumerable<HoverInfo>> HoverAsync(int position, CancellationToken token)
    {
        if (!m_hasSupport || !m_support!.Capabilities.CanHover)
            throw new LanguageFeatureNotSupportedException($"{Code.Language.Id} does not support hovering over code");

        if (m_options.Hover == true)
        {
            var request = CreateSupportRequest();
            (bool Success, IEnumerable<HoverInfo>? Result) = await Task.Run(() =>
            {
                try
                {
                    return (true, m_support.Hover(request, Code, position, m_options.HoverOptions));
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error calling hover on language support | {e.ToString()}");
                }
                return default;
            });
            if (Success && !token.IsCancellationRequested)
                return Result!;
        }

        return Enumerable.Empty<HoverInfo>();
    }

    protected Task<IEnumerable<CompletionInfo>> CompleteAsync(int position)
    {
        return CompleteAsync(position, m_completeTask.NextToken());
    }

    /// <summary>
    /// Both token-less overloads take their token from the same completion source, and both end in
    /// the three-argument virtual method.
    /// </summary>
    protected Task<IEnumerable<CompletionInfo>> CompleteAsync(int position, bool isExplicit)
    {
        return CompleteAsync(position, isExplicit, m_completeTask.NextToken());
    }

    protected virtual Task<IEnumerable<CompletionInfo>> CompleteAsync(int position, CancellationToken token)
    {
        // Implicit completion: it passes false for isExplicit to the full overload.
        return CompleteAsync(position, false, token);
    }

    protected virtual async Task<IEnumerable<CompletionInfo>> CompleteAsync(int position, bool isExplicit, CancellationToken token)
    {
        if (!m_hasSupport || !m_support!.Capabilities.CanComplete)
            throw new LanguageFeatureNotSupportedException($"{Code.Language.Id} does not support code completion");

        if (m_options.Completion == true)
        {
            var request = CreateSupportRequest();
            // AsExplicit returns a request, and the variable is reassigned to it, so only explicit
            // calls send the changed request.
            if (isExplicit)
                request = request.AsExplicit();
            (bool Success, IEnumerable<CompletionInfo>? Result) = await Task.Run(() =>
            {
                try
                {
                    return (true, m_support.Complete(request, Code, position, m_options.CompleteOptions));
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error calling complete on language support | {e.ToString()}");
                }
                return default;
            });
            if (Success && !token.IsCancellationRequested)
                return Result!;
        }

        return Enumerable.Empty<CompletionInfo>();
    }

    protected Task<IEnumerable<SignatureInfo>> CompleteSignatureAsync(int position)
    {
        return CompleteSignatureAsync(position, m_completeSigTask.NextToken());
    }

    /// <summary>
    /// Signature help has no capability or option of its own: it checks CanComplete and the
    /// Completion option, but passes CompleteSignatureOptions to the support.
    /// </summary>
    protected virtual async Task<IEnumerable<SignatureInfo>> CompleteSignatureAsync(int position, CancellationToken token)
    {
        if (!m_hasSupport || !m_support!.Capabilities.CanComplete)
            throw new LanguageFeatureNotSupportedException($"{Code.Language.Id} does not support code signature completion");

        if (m_options.Completion == true)
        {
            var request = CreateSupportRequest();
            (bool Success, IEnumerable<SignatureInfo>? Result) = await Task.Run(() =>
            {
                try
                {
                    return (true, m_support.CompleteSignature(request, Code, position, m_options.CompleteSignatureOptions));
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error calling complete signature on language support | {e.ToString()}");
                }
                return default;
            });
            if (Success && !token.IsCancellationRequested)
                return Result!;
        }

        return Enumerable.Empty<SignatureInfo>();
    }

    protected Task<CompletionInfo> ResolveCompletionAsync(int position, CompletionInfo completion)
    {
        return ResolveCompletionAsync(position, completion, m_resolveTask.NextToken());
    }
    /// <summary>
    /// Unlike the other feature methods, this one never throws for missing support. It returns the
    /// input completion unchanged when support, the resolve interface or the Completion option is
    /// missing, when the call fails, or when the token has been cancelled.
    /// </summary>
    protected virtual async Task<CompletionInfo> ResolveCompletionAsync(int position, CompletionInfo completion, CancellationToken token)
    {
        if (!m_hasSupport || !m_support!.Capabilities.CanComplete || m_support is not ISupportResolve resolver || m_options.Completion != true)
            return completion;

        var request = CreateSupportRequest();
        (bool Success, CompletionInfo Result) = await Task.Run(() =>
        {
            try
            {
                return (true, resolver.ResolveCompletion(request, Code, position, completion, m_options.CompleteOptions));
            }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error calling resolve completion on language support | {e.ToString()}");
            }
            return default;
        });

        // On failure Result holds default, but Success is false, so the original completion is
        // returned in its place.
        return (Success && !token.IsCancellationRequested) ? Result : completion;
    }

    /// <summary>
    /// No-op hooks that SetOptions calls on changes; subclasses override them to react.
    /// </summary>
    protected virtual Task SetDiagnostics(bool diagnostics) => Task.CompletedTask;

    protected virtual Task SetCompletion(bool completion) => Task.CompletedTask;

    protected virtual Task DiagnoseOptionsChanged() => Task.CompletedTask;

    protected virtual Task FormatOptionsChanged() => Task.CompletedTask;

    protected virtual Task HoverOptionsChanged() => Task.CompletedTask;

    protected virtual Task CompleteOptionsChanged() => Task.CompletedTask;

    protected virtual Task CompleteSignatureOptionsChanged() => Task.CompletedTask;


    // Editor functions

    public abstract Task SetReadOnly(bool readOnly);
    public abstract Task Goto(TextPosition position);
    public abstract Task<TextPosition> GetPosition();
    public abstract Task<string> GetSelected();
    public abstract Task<string> CutSelected();
    public abstract Task ReplaceSelected(string text);
    public abstract Task SelectAll();
    public abstract Task TransformSelectedToCase(TextCasing casing);
    public abstract Task Find(TextSearchCriteria criteria);
    public abstract Task ClearFind();
    public abstract Task Break(TextPosition position, bool active);
    public abstract Task ClearBreak();
    public abstract Task Error(TextPosition position, string message, bool active);
    public abstract Task ClearError();
    public abstract Task ToggleBreakpoint();
    public abstract Task ZoomIn();
    public abstract Task ZoomOut();
    public abstract Task ZoomReset();
    public abstract Task FoldAll();
    public abstract Task UnfoldAll();
    public abstract Task FoldLevel(int level);
    public abstract Task UnfoldLevel(int level);
    public abstract Task FoldRegions();
    public abstract Task UnfoldRegions();
    /// <summary>
    /// Called by every feature method before it reaches the language support; it must produce a
    /// fresh request for each call.
    /// </summary>
    protected abstract SupportRequest CreateSupportRequest();
    protected abstract Task SetAppearance(Appearance appearance);
    protected abstract Task SetFont(Font font);
    protected abstract Task SetErrorColors();
    protected abstract Task SetLineNumbers(bool linenumbers);
    protected abstract Task SetWhiteSpaces(bool whitespaces);
    protected abstract Task SetWhiteSpaceIndents(bool whitespaceIndents);
    protected abstract Task SetIndentationGuides(bool indentGuides);
    protected abstract Task SetMiniMap(bool minimap);
    protected abstract Task SetTabSize(int tabSize);
    protected abstract Task SetRuler(int ruler);
    /// <summary>
    /// Raisers for the public events; they do nothing when there are no subscribers.
    /// </summary>
    protected virtual void OnContextMenu(TextEditorMenuArgs args) => ContextMenu?.Invoke(args);

    protected virtual void OnOpenCode(TextEditorOpenCodeArgs args) => OpenCode?.Invoke(args);

    /// <summary>
    /// Wraps the template in TextEditorOpenCodeArgs and raises the same OpenCode event as the
    /// overload above.
    /// </summary>
    protected virtual void OnOpenCode(Template template) => OpenCode?.Invoke(new TextEditorOpenCodeArgs(template));

    protected virtual void OnErrorClicked() => ErrorClicked?.Invoke();

    protected virtual void OnErrorCleared() => ErrorCleared?.Invoke();


    // Dispose

    public void Dispose()
    {
        // The token sources are disposed before the subclass cleanup runs in Dispose(bool).
        m_diagTask.Dispose();
        m_formatTask.Dispose();
        m_hoverTask.Dispose();
        m_completeTask.Dispose();
        m_completeSigTask.Dispose();
        m_resolveTask.Dispose();
        Dispose(true);
        // Dispose(true) runs before SuppressFinalize, so subclasses that override Dispose(bool)
        // get their cleanup on this path.
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// The base class has nothing more to release; subclasses override this to free their widget
    /// resources.
    /// </summary>
    protected virtual void Dispose(bool disposing) { }
}
