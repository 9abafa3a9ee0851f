using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Profiling;
using Rhino.UI;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// One profiled run of a code open in the editor: restores the code (packages and environ), then
/// profiles it, sync or async as its text says ("// async: true"). What it writes shows in the
/// console, and so do its errors, which also become the problems of the code. The editor is in the
/// profiling state from the restore until the context is disposed.
/// </summary>
internal sealed class ProfileCodeContext : IDisposable
{
  readonly RCE _rce;
  readonly CodeEditor _editor;
  bool _profiling;

  public Code Code => _editor.Code;

  /// <summary>
  /// Whether the code is profiled asynchronously; an undetermined result counts as sync.
  /// </summary>
  public bool IsAsync { get; }

  ProfileCodeContext(RCE rce, CodeEditor editor)
  {
    _rce = rce;
    _editor = editor;
    IsAsync = editor.Code.CheckAsync().IsAsyncOrDefault(false);
  }

  public static ProfileCodeContext CreateContext(RCE rce, CodeEditor editor)
  {
    if (rce is null) throw new ArgumentNullException(nameof(rce));
    if (editor is null) throw new ArgumentNullException(nameof(editor));
    return new ProfileCodeContext(rce, editor);
  }

  /// <summary>
  /// Restores the packages and environ of the code off the calling thread; false, with the error
  /// told, when it cannot. A restore ahead of a bound command leaves the editor's console and
  /// state to that command.
  /// </summary>
  public async Task<bool> RestoreCodeAsync(bool forBoundCommand)
  {
    if (!forBoundCommand)
      Begin();

    try
    {
      var code = Code;
      await Task.Run(() => code.RestorePackages());
      return true;
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error restoring code | {ex}");
      _rce.NotifyError(string.Format(Localization.LocalizeString("Error restoring script | {0}", 308), ex.Message));
      return false;
    }
  }

  public void ProfileCode() => Report(() => { Code.Profile(CreateProfileContext()); return Task.CompletedTask; }).GetAwaiter().GetResult();

  public Task ProfileCodeAsync() => Report(() => Code.ProfileAsync(CreateProfileContext()));

  ProfileContext CreateProfileContext() => new ProfileContext("editor") { OutputStream = _outputStream };

  readonly MemoryStream _outputStream = new MemoryStream();

  void Begin()
  {
    _rce.Activate(_editor);
    _rce.ActiveState.DismissNotification();
    _rce.Console.Clear();
    _rce.Console.ActiveTray = ConsoleTray.Output;
    _rce.ActiveOptions.ShowConsole = true;
    _rce.ActiveState.CurrentState = EditorState.ProfilingCode;
    _profiling = true;
  }

  /// <summary>
  /// Runs the profile with the console taken: .NET languages write to the console, others
  /// (Python) to the run's output stream.
  /// </summary>
  async Task Report(Func<Task> profile)
  {
    var output = new StringWriter();
    var stdout = System.Console.Out;
    var stderr = System.Console.Error;
    var diagnostics = new List<Diagnostic>();
    try
    {
      System.Console.SetOut(output);
      System.Console.SetError(output);
      await profile();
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
    finally
    {
      System.Console.SetOut(stdout);
      System.Console.SetError(stderr);
    }

    _rce.Console.Write(output.ToString() + System.Text.Encoding.UTF8.GetString(_outputStream.ToArray()));
    Code.Diagnostics.Set(diagnostics);
    _rce.Console.SetProblems(diagnostics);
    foreach (var diagnostic in diagnostics)
      _rce.Console.WriteLine(EditorConsole.FormatProblem(diagnostic));

    if (diagnostics.Any(d => d.Severity == DiagnosticSeverity.Error))
      _rce.NotifyError(Localization.LocalizeString("Script failed", 603));
  }

  public void Dispose()
  {
    if (_profiling)
      _rce.ActiveState.CurrentState = EditorState.Ready;
    _profiling = false;
  }
}
