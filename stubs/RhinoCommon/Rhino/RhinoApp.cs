// Stand-in for the CAD host's application object: the command line is the console.
using System;
using System.Collections.Generic;

namespace Rhino
{
  public static class RhinoApp
  {
    static readonly Queue<string> s_typed = new Queue<string>();

    /// <summary>Where the host takes typed lines from when no item is queued.</summary>
    internal static Func<string> LineSource = Console.ReadLine;

    /// <summary>True when the host runs with no windows (no display to open them on).</summary>
    /// <summary>True when the host runs a script without a user (no dialogs): off unless the host is started so.</summary>
    public static bool IsRunningBatchMode { get; internal set; }
    public static bool IsRunningHeadless => string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"));

    /// <summary>Whether the user allows the host to use the internet (the options setting; allowed by default).</summary>
    public static bool IsInternetAccessAllowed { get; set; } = true;
    /// <summary>True when the signed-in account is one of the maker's own staff; no account signs in here.</summary>
    public static bool IsLoggedInAsTelteRaUser => false;
    /// <summary>The host's version.</summary>
    public static Version Version => typeof(RhinoApp).Assembly.GetName().Version;
    public static int ExeVersion => Version.Major;
    /// <summary>The source revision the host was built from: the stand-in is built from no tracked revision, so it is empty.</summary>
    public static string VersionControlRevision => string.Empty;
    public static int ExeServiceRelease => Version.Minor;
    public static string SchemeName => "Default";
    /// <summary>The stand-in host shows no main window.</summary>
    public static IntPtr MainWindowHandle() { return IntPtr.Zero; }
    /// <summary>Raised when the user presses Esc: an Esc typed ahead or posted to the running command while it waits.</summary>
    public static event EventHandler EscapeKeyPressed;
    /// <summary>The id of the host program (the stand-in's own).</summary>
    public static Guid CurrentRhinoId { get; } = new Guid("5b0b8c1e-3f7e-4d59-9a39-6f1d2c7b8a40");
    /// <summary>The object a loaded plug-in, found by name, offers to others; null when there is no such plug-in.</summary>
    public static object GetPlugInObject(string plugin)
    {
      foreach (var p in PlugIns.PlugIn.Loaded)
        if (string.Equals(p.Name, plugin, StringComparison.OrdinalIgnoreCase)) return p.GetPlugInObject();
      return null;
    }
    /// <summary>The object the loaded plug-in with the id offers to others; null when there is no such plug-in.</summary>
    public static object GetPlugInObject(Guid pluginId)
    {
      return PlugIns.PlugIn.Find(pluginId)?.GetPlugInObject();
    }
    public static void SetFocusToMainWindow() { }
    public static void RefreshScreen() { }
    static int s_main_thread = System.Threading.Thread.CurrentThread.ManagedThreadId;
    public static bool IsOnMainThread => System.Threading.Thread.CurrentThread.ManagedThreadId == s_main_thread;
    public static bool InvokeRequired => !IsOnMainThread;
    /// <summary>The thread that runs the commands is the user-interface thread.</summary>
    internal static void UseCurrentThreadAsUiThread() { s_main_thread = System.Threading.Thread.CurrentThread.ManagedThreadId; }
    static readonly Queue<Action> s_posted = new Queue<Action>();
    /// <summary>On the user-interface thread the method runs at once; from another thread it is queued, and the
    /// user-interface thread runs it when it waits or idles.</summary>
    public static void InvokeOnUiThread(Delegate method, params object[] args)
    {
      if (method == null) return;
      if (IsOnMainThread) { method.DynamicInvoke(args); return; }
      lock (s_posted) s_posted.Enqueue(() => method.DynamicInvoke(args));
    }
    /// <summary>Runs what other threads queued for the user-interface thread.</summary>
    internal static void RunPosted()
    {
      if (!IsOnMainThread) return;
      for (; ; )
      {
        Action posted;
        lock (s_posted) { if (s_posted.Count == 0) return; posted = s_posted.Dequeue(); }
        posted();
      }
    }
    /// <summary>Lets pending window messages run; an Esc next in the typed items is the Esc key to those who listen for it.</summary>
    public static void Wait()
    {
      RunPosted();
      System.Windows.Forms.Application.DoEvents();
      if (EscapeKeyPressed == null || s_typed.Count == 0 || !string.Equals(s_typed.Peek(), "Esc", StringComparison.OrdinalIgnoreCase)) return;
      s_typed.Dequeue();
      EscapeKeyPressed(null, EventArgs.Empty);
    }
    public static void Wait(int milliseconds) { System.Threading.Thread.Sleep(Math.Max(0, milliseconds)); Wait(); }
    /// <summary>The number of commands running (nested ones count too).</summary>
    public static int InCommand() { return Commands.Command.GetCommandStack().Length; }
    public static event EventHandler Idle;
    public static event EventHandler Closing;
    internal static void RaiseIdle() { RunPosted(); Idle?.Invoke(null, EventArgs.Empty); }
    internal static void RaiseClosing() { IsClosing = true; Closing?.Invoke(null, EventArgs.Empty); }
    /// <summary>True once the host has begun to close (Closing raised).</summary>
    public static bool IsClosing { get; private set; }
    /// <summary>True once Exit asked the host to end.</summary>
    public static bool IsExiting => ExitRequested;
    /// <summary>Set by Exit: the host ends once the running command returns.</summary>
    internal static bool ExitRequested { get; set; }
    /// <summary>Asks the host to close once the running command has ended.</summary>
    public static void Exit() { ExitRequested = true; }

    static readonly System.Text.StringBuilder s_history = new System.Text.StringBuilder();
    /// <summary>All the command line has shown in this session.</summary>
    public static string CommandHistoryWindowText { get { lock (s_history) return s_history.ToString(); } }
    static void History(string text) { lock (s_history) s_history.Append(text); }
    public static void Write(string message) { Console.Write(message); History(message); }
    public static void Write(string format, params object[] args) { Write(string.Format(format, args)); }
    public static void WriteLine() { Console.WriteLine(); History(Environment.NewLine); }
    public static void WriteLine(string message) { Console.WriteLine(message); History(message + Environment.NewLine); }
    public static void WriteLine(string format, params object[] args) { WriteLine(string.Format(format, args)); }

    /// <summary>Raised when application settings change.</summary>
    public static event EventHandler AppSettingsChanged;
    internal static void OnAppSettingsChanged() { AppSettingsChanged?.Invoke(null, EventArgs.Empty); }

    /// <summary>Runs typed command lines; set by the host program.</summary>
    internal static Func<string, bool> ScriptRunner;
    /// <summary>Runs a macro (command names and the items for their prompts) through the host.</summary>
    public static bool RunScript(string script, bool echo)
    {
      if (ScriptRunner == null || string.IsNullOrWhiteSpace(script)) return false;
      if (echo) WriteLine(script);
      return ScriptRunner(script);
    }
    public static bool RunScript(uint documentSerialNumber, string script, bool echo) { return RunScript(script, echo); }
    /// <summary>Runs one command by name through the host: Success when it ran, else Failure.</summary>
    public static Commands.Result ExecuteCommand(RhinoDoc document, string commandName) { return RunScript(commandName, false) ? Commands.Result.Success : Commands.Result.Failure; }
    public static bool RunScript(string script, string mruDisplayString, bool echo) { return RunScript(script, echo); }
    public static bool RunScript(uint documentSerialNumber, string script, string mruDisplayString, bool echo) { return RunScript(script, echo); }

    /// <summary>The kind of licence installed: none is (the licence service stand-in refuses).</summary>
    public static Installation InstallationType => Installation.Undefined;
    /// <summary>The days left on a timed licence: none.</summary>
    public static int DaysUntilExpiration => 0;
    /// <summary>Asks the licence service to refresh the licence: the service stand-in refuses.</summary>
    public static bool RefreshRhinoLicense()
    {
      WriteLine("The licence service refused to refresh the licence.");
      return false;
    }

    /// <summary>Types the characters on the command line; with the return they answer the running command's prompt, or run as a command line.</summary>
    public static void SendKeystrokes(string characters, bool appendReturn)
    {
      Write(characters ?? string.Empty);
      if (!appendReturn) return;
      WriteLine();
      if (InCommand() > 0) QueueItems(new[] { characters ?? string.Empty });
      else RunScript(characters, false);
    }
    /// <summary>Posts an Escape to the document's running command: its prompt ends as cancelled.</summary>
    public static void PostCancelEvent(uint runtimeDocSerialNumber) { if (InCommand() > 0) QueueItems(new[] { "Esc" }); }
    /// <summary>Posts an Enter to the document's running command: its prompt ends as pressing Enter does.</summary>
    public static void PostEnterEvent(uint runtimeDocSerialNumber, bool bRepeatedEnter) { if (InCommand() > 0) QueueItems(new[] { string.Empty }); }

    public static void SetCommandPrompt(string prompt) { CommandPrompt = prompt ?? string.Empty; if (!string.IsNullOrEmpty(prompt)) WriteLine(prompt); }
    /// <summary>The prompt last set on the command line.</summary>
    public static string CommandPrompt { get; private set; } = string.Empty;
    public static void SetCommandPrompt(string prompt, string promptDefault) { SetCommandPrompt(prompt); }
    public static void SetCommandPromptMessage(string prompt) { SetCommandPrompt(prompt); }

    /// <summary>Evaluates a text field formula such as %&lt;UserText("key")&gt;% for an object.</summary>
    /// <summary>Evaluates the formula for an object inside blocks: the innermost block instance is the context.</summary>
    public static string ParseTextField(string formula, DocObjects.RhinoObject obj, DocObjects.RhinoObject topParentObject, DocObjects.RhinoObject immediateParentObject)
    {
      return TextFieldEvaluator.Evaluate(formula, obj, immediateParentObject ?? topParentObject);
    }
    public static string ParseTextField(string formula, DocObjects.RhinoObject obj, DocObjects.RhinoObject topParentObject)
    {
      return TextFieldEvaluator.Evaluate(formula, obj, topParentObject);
    }

    /// <summary>Queues the items typed after a command name for its prompts.</summary>
    internal static void QueueItems(IEnumerable<string> items)
    {
      foreach (var item in items) s_typed.Enqueue(item);
    }

    internal static void ClearItems() { s_typed.Clear(); }

    /// <summary>Whether typed items are queued for the next prompts.</summary>
    internal static bool HasItems => s_typed.Count > 0;

    /// <summary>Removes and returns the items still queued.</summary>
    internal static List<string> TakeItems()
    {
      var items = new List<string>(s_typed);
      s_typed.Clear();
      return items;
    }

    /// <summary>A line typed at a prompt after '!': it cancels the running command, and the host runs it once the command has ended.</summary>
    internal static string LineAfterCancel;

    /// <summary>The next typed item for a prompt, or null at the end of input.</summary>
    internal static string ReadItem()
    {
      while (s_typed.Count == 0)
      {
        var line = LineSource();
        if (line == null) return null;
        if (line.TrimStart().StartsWith("!")) { LineAfterCancel = line; return "Esc"; }
        QueueItems(SplitItems(line));
        if (line.Trim().Length == 0) return string.Empty;
      }
      return s_typed.Dequeue();
    }

    /// <summary>Splits a typed line into items; double quotes keep spaces inside one item.</summary>
    internal static List<string> SplitItems(string line)
    {
      var items = new List<string>();
      var current = new System.Text.StringBuilder();
      bool quoted = false, any = false;
      foreach (char c in line)
      {
        if (c == '"') { quoted = !quoted; any = true; continue; }
        if (char.IsWhiteSpace(c) && !quoted)
        {
          if (any) items.Add(current.ToString());
          current.Clear(); any = false;
          continue;
        }
        current.Append(c); any = true;
      }
      if (any) items.Add(current.ToString());
      return items;
    }
  }
}
