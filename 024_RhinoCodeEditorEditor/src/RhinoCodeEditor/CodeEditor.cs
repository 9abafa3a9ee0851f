using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Ed.Common;
using Ed.Eto;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor;

/// <summary>
/// One code open in the editor: the code, the control editing its text, and what its language's
/// support gives the control (completions, signature help, diagnostics). Edits in the control go
/// to the code's text at once.
/// </summary>
public sealed class CodeEditor : IDisposable
{
  readonly ISupport _support;
  bool _syncing;

  public RCE Editor { get; }
  public Code Code { get; }
  public EdEditor Control { get; }

  /// <summary>
  /// Whether the text changed since it was opened or last saved.
  /// </summary>
  public bool IsModified { get; private set; }

  public string Title => (string.IsNullOrEmpty(Code.Title) ? "untitled" : Code.Title) + (IsModified ? "*" : string.Empty);

  public EditorTheme Theme { get; private set; } = EditorTheme.Empty;

  /// <summary>
  /// The matches of the last search in the text.
  /// </summary>
  public IReadOnlyList<(string[], int, int, int, int, bool)> FoundMatches { get; private set; } = Array.Empty<(string[], int, int, int, int, bool)>();

  public event EventHandler Modified;

  internal CodeEditor(RCE rce, Code code)
  {
    Editor = rce;
    Code = code;
    _support = code.Language.Support;

    Control = new EdEditor { Text = code.Text };
    Control.ReadOnly = code.Text.IsReadOnly;
    if (CanComplete)
    {
      // "(" opens signature help in the control; the other triggers open completions.
      Control.CompletionTriggers = _support.GetCompletionTriggers().Where(c => c != '(').ToArray();
      Control.CompletionProvider = position => Task.Run(() => Complete(position));
      Control.SignatureHelpProvider = position => Task.Run(() => CompleteSignature(position));
    }

    Control.TextChanged += OnControlTextChanged;
    Code.Text.Changed += OnCodeTextChanged;
    Code.Diagnostics.Changed += OnDiagnosticsChanged;
    Editor.ActiveOptions.Changed += OnOptionsChanged;
    ApplyTheme(ThemeRegistry.ActiveTheme);
    OnOptionsChanged(OptionsScope.EditingOptions);
    OnDiagnosticsChanged(Code);
  }

  bool CanComplete => _support is not null && _support.Capabilities.CanComplete;
  bool CanDiagnose => _support is not null && _support.Capabilities.CanDiagnose;

  #region Text

  void OnControlTextChanged(object sender, EventArgs e)
  {
    if (_syncing)
      return;
    string text = Code.Text;
    if (text == Control.Text)
      return;

    _syncing = true;
    try { Code.Text.Set(Control.Text); }
    finally { _syncing = false; }
    SetModified(true);
    Editor.ActiveState.RaiseChanged(StateScope.CodeTextChange);
    if (CanDiagnose)
      _ = DiagnoseAsync();
  }

  void OnCodeTextChanged(Code sender, EventArgs e)
  {
    if (_syncing)
      return;
    // The code's text changed from elsewhere (a format, a template): the control shows it.
    Application(() =>
    {
      _syncing = true;
      try { Control.Text = Code.Text; }
      finally { _syncing = false; }
    });
  }

  void SetModified(bool modified)
  {
    if (IsModified == modified)
      return;
    IsModified = modified;
    Modified?.Invoke(this, EventArgs.Empty);
  }

  /// <summary>
  /// Stores the code: into its own storage, or into the file given (which then becomes its
  /// storage). False when the code has no storage and none is given.
  /// </summary>
  public bool Save(Uri saveAs = null)
  {
    if (saveAs is not null)
      Code.Store(new Rhino.Runtime.Code.Storage.Local.FileStorage(saveAs));
    else if (Code.HasStorage)
      Code.Store();
    else
      return false;

    SetModified(false);
    // Saved into another file, the code takes that file's name as its title.
    if (saveAs is not null)
      Modified?.Invoke(this, EventArgs.Empty);
    return true;
  }

  void OnOptionsChanged(OptionsScope scope)
  {
    var options = Editor.ActiveOptions.GetEditorOptions(Code.Language.Id);
    // Unset indents with spaces, as the indent toggle shows it.
    Control.IndentWithSpaces = options.WhiteSpaceIndent ?? true;
    Control.TabSize = options.TabSize ?? Control.TabSize;
  }

  #endregion Text

  #region Support

  IList<CompletionItem> Complete(int position)
  {
    var options = Editor.ActiveOptions.GetEditorOptions(Code.Language.Id);
    if (options.Completion == false)
      return new List<CompletionItem>();
    try
    {
      return _support.Complete(SupportRequest.Empty, Code, position, options.CompleteOptions)
        .Select(c => new CompletionItem(c.Text, c.Kind.ToString())
        {
          detail = c.Detail,
          documentation = c.Description,
          insertText = string.IsNullOrEmpty(c.CommitText) ? null : c.CommitText
        })
        .OrderBy(c => c.label, StringComparer.OrdinalIgnoreCase)
        .ToList();
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error calling autocomplete on language support | {ex}");
      return new List<CompletionItem>();
    }
  }

  IList<SignatureHelpItem> CompleteSignature(int position)
  {
    var options = Editor.ActiveOptions.GetEditorOptions(Code.Language.Id);
    if (options.Completion == false)
      return new List<SignatureHelpItem>();
    try
    {
      return _support.CompleteSignature(SupportRequest.Empty, Code, position, options.CompleteSignatureOptions)
        .Select(s => new SignatureHelpItem(s.Text, s.Description,
          (s.Parameters ?? Array.Empty<SignatureParamInfo>()).Select(p => new SignatureHelpParameter(p.Name, p.Description))))
        .ToList();
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error calling signature help on language support | {ex}");
      return new List<SignatureHelpItem>();
    }
  }

  async Task DiagnoseAsync()
  {
    var options = Editor.ActiveOptions.GetEditorOptions(Code.Language.Id);
    if (options.Diagnostics != true)
      return;
    try
    {
      var diagnostics = await Task.Run(() => _support.Diagnose(SupportRequest.Empty, Code, options.DiagnoseOptions).ToList());
      Code.Diagnostics.Set(diagnostics);
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error calling diagnose on language support | {ex}");
    }
  }

  void OnDiagnosticsChanged(Code sender)
  {
    Application(() =>
    {
      Control.SetMarkers(Code.Diagnostics.Select(d => (d.Reference?.Position.LineNumber ?? 0, ToSeverity(d.Severity), d.Message)));
      if (ReferenceEquals(Editor.ActiveState.ActiveCode, this))
        Editor.Console.SetProblems(Code.Diagnostics);
      Editor.ActiveState.RaiseChanged(StateScope.CodeDiagnosticsChange);
    });
  }

  static Ed.Eto.DiagnosticSeverity ToSeverity(Rhino.Runtime.Code.Diagnostics.DiagnosticSeverity severity)
  {
    switch (severity)
    {
      case Rhino.Runtime.Code.Diagnostics.DiagnosticSeverity.Error: return Ed.Eto.DiagnosticSeverity.Error;
      case Rhino.Runtime.Code.Diagnostics.DiagnosticSeverity.Warning: return Ed.Eto.DiagnosticSeverity.Warning;
      case Rhino.Runtime.Code.Diagnostics.DiagnosticSeverity.Info: return Ed.Eto.DiagnosticSeverity.Information;
      default: return Ed.Eto.DiagnosticSeverity.Hint;
    }
  }

  #endregion Support

  /// <summary>
  /// Searches the text for the criteria; empty criteria clear the search.
  /// </summary>
  public void Find(TextSearchCriteria criteria)
  {
    if (criteria is null || !criteria.HasSearchTerm)
    {
      _ = Control.ClearFindMatchesAsync();
      FoundMatches = Array.Empty<(string[], int, int, int, int, bool)>();
      return;
    }
    FoundMatches = Control.FindMatchesAsync(criteria.SearchTerm, criteria.IsRegex, criteria.IsCaseSensitive, false, false).Result.ToList();
  }

  public void ApplyTheme(Theme theme)
  {
    Control.Theme = theme.CodeTheme;
    Theme = theme.EditorTheme;
  }

  static void Application(Action action)
  {
    if (Eto.Forms.Application.Instance is { } app)
      app.Invoke(action);
    else
      action();
  }

  public void Dispose()
  {
    Control.TextChanged -= OnControlTextChanged;
    Code.Text.Changed -= OnCodeTextChanged;
    Code.Diagnostics.Changed -= OnDiagnosticsChanged;
    Editor.ActiveOptions.Changed -= OnOptionsChanged;
    Control.Dispose();
  }
}
