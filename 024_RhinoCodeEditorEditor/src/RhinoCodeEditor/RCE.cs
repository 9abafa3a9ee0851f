using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Eto.Drawing;
using Eto.Forms;
using GhPython.MacForms;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using RhinoCodeEditor.Controls;
using RhinoCodeEditor.Editor.Commands;
using RhinoCodeEditor.Editor.Panels;
using RhinoCodeEditor.Themes;
using Theme = RhinoCodeEditor.Themes.Theme;

namespace RhinoCodeEditor;

/// <summary>
/// The script editor: a window with the codes open in it (one tab each), a tool bar of its
/// commands, a browser side panel and a console with the output of the runs and the problems of
/// the active code. Its commands are the editor commands of this assembly (named by their
/// CommandId attribute) and one per theme; each follows the state and options of its scopes.
/// </summary>
public sealed class RCE
{
  static readonly List<RCE> s_editors = new List<RCE>();

  readonly List<CodeEditor> _codes = new List<CodeEditor>();
  readonly List<BaseCommand> _commands = new List<BaseCommand>();
  readonly TabControl _tabs = new TabControl();
  readonly Label _notification = new Label { Visible = false };
  readonly Panel _browserPanel = new Panel { Width = 200 };
  readonly StackLayout _toolbar = new StackLayout { Orientation = Orientation.Horizontal, Spacing = Theme.LayoutSpacing };
  readonly TableLayout _layout;
  readonly TableRow _consoleRow;
  bool _activating;
  bool _shown;

  #region Properties

  /// <summary>
  /// The editors open now.
  /// </summary>
  public static IReadOnlyList<RCE> Editors => s_editors;

  public RCEOptions Options { get; }
  public ActiveOptions ActiveOptions { get; } = new ActiveOptions();
  public ActiveState ActiveState { get; } = new ActiveState();
  public EditorConsole Console { get; } = new EditorConsole();
  public EditorBrowser Browser { get; } = new EditorBrowser();

  /// <summary>
  /// The editor's window; null when it is embedded (see Content).
  /// </summary>
  public Form Window { get; }

  /// <summary>
  /// The editor's whole view, to place in a host's window when embedded.
  /// </summary>
  public Control Content => _layout;

  /// <summary>
  /// The codes open in the editor, and their views.
  /// </summary>
  public EditorCodes Codes { get; }

  public IEnumerable<BaseCommand> Commands => _commands;

  /// <summary>
  /// The find and replace window opened last.
  /// </summary>
  public FindAndReplaceForm FindReplaceForm { get; private set; }

  public event EventHandler Closed;

  #endregion Properties

  #region Initialization

  public RCE(RCEOptions options = null)
  {
    Options = options ?? RCEOptions.Default;
    Codes = new EditorCodes(_codes);
    ActiveState.CurrentState = EditorState.Loading;

    _consoleRow = new TableRow(Console.Content);
    _layout = new TableLayout
    {
      Padding = Theme.LayoutSpacing,
      Spacing = new Size(Theme.LayoutSpacing, Theme.LayoutSpacing),
      Rows =
      {
        _toolbar,
        _notification,
        new TableRow(new TableLayout(new TableRow(_browserPanel, new TableCell(_tabs, true)))) { ScaleHeight = true },
        _consoleRow
      }
    };

    CreateCommands();
    foreach (var command in _commands.Where(c => !c.Hidden && c.Id.StartsWith("editor.") && IsToolbarCommand(c)))
      _toolbar.Items.Add(command.CreateButton());

    _tabs.SelectedIndexChanged += (s, e) =>
    {
      if (_activating)
        return;
      var index = _tabs.SelectedIndex;
      if (index >= 0 && index < _codes.Count)
        Activate(_codes[index]);
    };

    ActiveState.Changed += OnStateChanged;
    ActiveOptions.Changed += OnOptionsChanged;
    ThemeRegistry.ActiveThemeChanged += OnThemeChanged;

    if (!Options.Embedded)
    {
      Window = new Form
      {
        Title = Options.Title,
        ClientSize = new Size(900, 640),
        Content = _layout
      };
      Window.KeyDown += OnKeyDown;
      Window.Shown += (s, e) => _shown = true;
      Window.Closed += (s, e) => { _shown = false; OnClosed(); };
    }

    s_editors.Add(this);
    ApplyLayout();
    ApplyTheme();
    ActiveState.CurrentState = EditorState.Ready;
  }

  static bool IsToolbarCommand(BaseCommand command) =>
    command is OpenCodeCommand or SaveCodeCommand or RunCodeCommand or FindReplaceCommand;

  void CreateCommands()
  {
    var types = typeof(RCE).Assembly.GetTypes()
      .Where(t => !t.IsAbstract && typeof(BaseCommand).IsAssignableFrom(t)
        && t.GetCustomAttribute<Attributes.CommandIdAttribute>() is not null
        && t.GetCustomAttribute<Attributes.DeactivatedCommandAttribute>() is null
        && t.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, Type.EmptyTypes, null) is not null)
      .OrderBy(t => t.GetCustomAttribute<Attributes.CommandIdAttribute>().Id, StringComparer.Ordinal);

    foreach (var type in types)
    {
      try
      {
        _commands.Add((BaseCommand)Activator.CreateInstance(type, true));
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error creating editor command {type} | {ex}");
      }
    }

    foreach (var theme in ThemeRegistry.Themes)
      _commands.Add(new ThemeCommand(theme));

    foreach (var command in _commands)
      command.Attach(this);
  }

  #endregion Initialization

  #region Editor

  /// <summary>
  /// Opens the editor: the one open already, or a new one in its own window.
  /// </summary>
  public static RCE Open()
  {
    var rce = s_editors.FirstOrDefault(e => !e.Options.Embedded) ?? new RCE();
    rce.Show();
    return rce;
  }

  public void Show()
  {
    if (Window is null)
      return;
    if (_shown)
      Window.BringToFront();
    else
      Window.Show();
  }

  public void Close()
  {
    if (Window is not null)
      Window.Close();
    else
      OnClosed();
  }

  void OnClosed()
  {
    if (ActiveState.CurrentState == EditorState.Unloaded)
      return;
    ActiveState.CurrentState = EditorState.Unloading;
    FindReplaceForm?.Close();
    ThemeRegistry.ActiveThemeChanged -= OnThemeChanged;
    foreach (var code in _codes)
      code.Dispose();
    _codes.Clear();
    s_editors.Remove(this);
    ActiveState.ActiveCode = null;
    ActiveState.CurrentState = EditorState.Unloaded;
    Closed?.Invoke(this, EventArgs.Empty);
  }

  public BaseCommand GetCommand(string id) => _commands.FirstOrDefault(c => c.Id == id);

  /// <summary>
  /// Runs the command of that id; false when there is none or it is disabled.
  /// </summary>
  public bool Execute(string id)
  {
    if (GetCommand(id) is not { } command)
      return false;
    command.UpdateState(this);
    if (!command.Enabled)
      return false;
    command.Execute();
    return true;
  }

  void OnKeyDown(object sender, KeyEventArgs e)
  {
    if (e.KeyData == Keys.None)
      return;
    var command = _commands.FirstOrDefault(c => c.Keys == e.KeyData);
    if (command is null)
      return;
    command.Execute();
    e.Handled = true;
  }

  public void NotifyError(string message)
  {
    ActiveState.Notify(message, true);
    Console.WriteLine(message);
  }

  public void Notify(string message) => ActiveState.Notify(message);

  public static void OpenUrl(string url)
  {
    try
    {
      Application.Instance?.Open(url);
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error opening url {url} | {ex}");
    }
  }

  #endregion Editor

  #region Codes

  /// <summary>
  /// Opens a new code of the given text; its language comes from the text (e.g. a "// #! csharp"
  /// first line).
  /// </summary>
  public CodeEditor NewCode(string text) => OpenCode(RhinoCode.CreateCode(text));

  /// <summary>
  /// Opens the script file (its language comes from its extension), or shows it when it is open
  /// already.
  /// </summary>
  public CodeEditor OpenCode(Uri uri)
  {
    var open = _codes.FirstOrDefault(c => c.Code.Uri is { } u && u == uri);
    if (open is not null)
    {
      Activate(open);
      return open;
    }
    return OpenCode(RhinoCode.CreateCode(uri));
  }

  public CodeEditor OpenCode(string path) => OpenCode(new Uri(Path.GetFullPath(path)));

  public CodeEditor OpenCode(Code code)
  {
    var editor = new CodeEditor(this, code);
    _codes.Add(editor);
    var page = new TabPage { Text = editor.Title, Content = editor.Control };
    editor.Modified += (s, e) => page.Text = editor.Title;
    _activating = true;
    try { _tabs.Pages.Add(page); }
    finally { _activating = false; }
    Activate(editor);
    return editor;
  }

  public void Activate(CodeEditor editor)
  {
    var index = _codes.IndexOf(editor);
    if (index < 0)
      return;
    _activating = true;
    try { _tabs.SelectedIndex = index; }
    finally { _activating = false; }
    ActiveState.ActiveCode = editor;
    Console.SetProblems(editor.Code.Diagnostics);
  }

  public void CloseCode(CodeEditor editor)
  {
    var index = _codes.IndexOf(editor);
    if (index < 0)
      return;
    _codes.RemoveAt(index);
    _activating = true;
    try { _tabs.Pages.RemoveAt(index); }
    finally { _activating = false; }
    editor.Dispose();
    if (ReferenceEquals(ActiveState.ActiveCode, editor))
    {
      ActiveState.ActiveCode = null;
      if (_codes.Count > 0)
        Activate(_codes[Math.Min(index, _codes.Count - 1)]);
      else
        Console.SetProblems(Enumerable.Empty<Diagnostic>());
    }
  }

  /// <summary>
  /// Saves the code into its file, or into the file given.
  /// </summary>
  public bool SaveCode(CodeEditor editor, Uri saveAs = null)
  {
    try
    {
      if (editor.Save(saveAs))
      {
        Notify(string.Format(Rhino.UI.Localization.LocalizeString("Saved {0}", 601), editor.Code.Title));
        return true;
      }
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error saving code | {ex}");
      NotifyError(string.Format(Rhino.UI.Localization.LocalizeString("Error saving script | {0}", 602), ex.Message));
    }
    return false;
  }

  /// <summary>
  /// Runs the code: what it writes shows in the console, and so do its errors, which also become
  /// the problems of the code (marked on their lines). True when it ran without error.
  /// </summary>
  public bool RunCode(CodeEditor editor)
  {
    if (editor is null)
      return false;

    Activate(editor);
    var code = editor.Code;
    ActiveState.DismissNotification();
    Console.Clear();
    Console.ActiveTray = ConsoleTray.Output;
    ActiveOptions.ShowConsole = true;
    ActiveState.CurrentState = EditorState.RunningCode;

    // .NET languages write to the console, others (Python) to the run's output stream.
    var output = new StringWriter();
    var outputStream = new MemoryStream();
    var stdout = System.Console.Out;
    var stderr = System.Console.Error;
    var diagnostics = new List<Diagnostic>();
    try
    {
      System.Console.SetOut(output);
      System.Console.SetError(output);
      code.Run(new RunContext("editor") { OutputStream = outputStream });
    }
    catch (CompileException ex)
    {
      diagnostics.AddRange(ex.Diagnosis);
    }
    catch (ExecuteException ex)
    {
      // A build error reaches here wrapped: its diagnosis names the lines at fault.
      var inner = ex.InnerException;
      while (inner is not null and not CompileException)
        inner = inner.InnerException;
      if (inner is CompileException compile)
        diagnostics.AddRange(compile.Diagnosis);
      else
      {
        var error = ex.InnerException ?? ex;
        diagnostics.Add(new Diagnostic(error.GetType().Name, DiagnosticSeverity.Error, error.Message, ex.Trace?.Reference, error));
      }
    }
    catch (Exception ex)
    {
      diagnostics.Add(new Diagnostic(ex.GetType().Name, DiagnosticSeverity.Error, ex.Message, ex));
    }
    finally
    {
      System.Console.SetOut(stdout);
      System.Console.SetError(stderr);
      ActiveState.CurrentState = EditorState.Ready;
    }

    Console.Write(output.ToString() + System.Text.Encoding.UTF8.GetString(outputStream.ToArray()));
    code.Diagnostics.Set(diagnostics);
    Console.SetProblems(diagnostics);
    foreach (var diagnostic in diagnostics)
      Console.WriteLine(EditorConsole.FormatProblem(diagnostic));

    var failed = diagnostics.Any(d => d.Severity == DiagnosticSeverity.Error);
    if (failed)
      NotifyError(Rhino.UI.Localization.LocalizeString("Script failed", 603));
    return !failed;
  }

  /// <summary>
  /// Opens the find and replace window over the active code.
  /// </summary>
  public FindAndReplaceForm ShowFindReplace()
  {
    if (ActiveState.ActiveCode is not { } editor)
      return null;
    FindReplaceForm?.Close();
    FindReplaceForm = new FindAndReplaceForm(editor.Control);
    if (Window is not null)
      FindReplaceForm.Owner = Window;
    FindReplaceForm.Show();
    return FindReplaceForm;
  }

  #endregion Codes

  #region State, options and style

  void OnStateChanged(StateScope scope)
  {
    _notification.Text = ActiveState.Notification ?? string.Empty;
    _notification.Visible = ActiveState.HasNotification;
    _notification.TextColor = ActiveState.NotificationIsError ? ThemeRegistry.ActiveTheme.ErrorColor : ThemeRegistry.ActiveTheme.ActiveTextColor;
    foreach (var command in _commands)
      if ((command.StateScope & scope) != 0)
        command.UpdateState(this);
  }

  void OnOptionsChanged(OptionsScope scope)
  {
    ApplyLayout();
    foreach (var command in _commands)
      if ((command.OptionsScope & scope) != 0)
        command.UpdateOptions(this);
  }

  void ApplyLayout()
  {
    Console.Content.Visible = ActiveOptions.ShowConsole;
    _browserPanel.Visible = ActiveOptions.ShowBrowser;
  }

  void OnThemeChanged(object sender, EventArgs e) => Application.Instance.Invoke(ApplyTheme);

  /// <summary>
  /// Restyles the editor with the active theme: its window, panels, buttons and codes.
  /// </summary>
  void ApplyTheme()
  {
    var theme = ThemeRegistry.ActiveTheme;
    _layout.BackgroundColor = theme.BackgroundColor;
    if (Window is not null)
      Window.BackgroundColor = theme.BackgroundColor;
    _browserPanel.BackgroundColor = theme.PanelColor;
    Console.OutputArea.BackgroundColor = theme.PanelColor;
    Console.OutputArea.TextColor = theme.ActiveTextColor;
    Console.ProblemsList.BackgroundColor = theme.PanelColor;
    Console.ProblemsList.TextColor = theme.ActiveTextColor;
    foreach (var button in _toolbar.Items.Select(i => i.Control).OfType<CommandButton>())
      button.UpdateTheme();
    foreach (var code in _codes)
      code.ApplyTheme(theme);
    foreach (var command in _commands)
      command.UpdateOptions(this);
  }

  #endregion State, options and style
}
