using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution.Debugging;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor;

/// <summary>
/// The editor's console: the output of the runs and the problems (errors and warnings) of the
/// active code, and the debugger's trays.
/// </summary>
public sealed class EditorConsole
{
  ConsoleTray _activeTray = ConsoleTray.Output;

  internal TextArea OutputArea { get; } = new TextArea { ReadOnly = true, Wrap = true };
  internal ListBox ProblemsList { get; } = new ListBox();
  internal Panel Content { get; } = new Panel();

  public BreakpointsTray Breakpoints { get; } = new BreakpointsTray();

  public EditorConsole()
  {
    Content.Content = OutputArea;
  }

  public ConsoleTray ActiveTray
  {
    get => _activeTray;
    set
    {
      _activeTray = value;
      Content.Content = value == ConsoleTray.Problems ? ProblemsList : OutputArea;
    }
  }

  /// <summary>
  /// All the text written to the console.
  /// </summary>
  public string Output => OutputArea.Text ?? string.Empty;

  /// <summary>
  /// The problems listed, one line each: "Error (line 3): message".
  /// </summary>
  public IReadOnlyList<string> Problems => ProblemsList.Items.Select(i => i.Text).ToList();

  public void Write(string text)
  {
    if (string.IsNullOrEmpty(text))
      return;
    OutputArea.Text = Output + text;
  }

  public void WriteLine(string text) => Write(text + Environment.NewLine);

  public void Clear() => OutputArea.Text = string.Empty;

  public void SetProblems(IEnumerable<Diagnostic> diagnostics)
  {
    ProblemsList.Items.Clear();
    foreach (var diagnostic in diagnostics)
      ProblemsList.Items.Add(FormatProblem(diagnostic));
  }

  public static string FormatProblem(Diagnostic diagnostic)
  {
    var line = diagnostic.Reference?.Position.LineNumber ?? 0;
    return line > 0
      ? $"{diagnostic.Severity} (line {line}): {diagnostic.Message}"
      : $"{diagnostic.Severity}: {diagnostic.Message}";
  }

  /// <summary>
  /// The debugger's breakpoints tray: the breakpoint selected in it.
  /// </summary>
  public sealed class BreakpointsTray
  {
    public DebugBreakpoint SelectedBreakpoint { get; set; }
  }
}
