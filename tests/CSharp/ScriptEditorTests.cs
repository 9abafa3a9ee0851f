/*
 * Drives the script editor headlessly through the host's command line and the editor's own
 * commands, checking what it opens, saves, runs, finds, completes, indents and themes. Each test
 * gets a fresh instance, so the constructor starts the Eto platform, points the runtime at a
 * shared temporary directory, makes a private script folder and loads the runtime's plug-in into a
 * new command registry. Dispose then closes every editor still open, puts the theme back to light
 * and removes the folder. Helpers write scripts into that folder, catch the window an action
 * shows, send keys through the protected key handler and poll for work the editor finishes later.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Eto.Forms;
using GhPython.MacForms;
using Rhino.Runtime.Code;
using RhinoCodeEditor;
using RhinoCodeEditor.Themes;
using RhinoCodePlatform.Rhino3D;
using Xunit;

namespace Tests
{
  public class ScriptEditorTests : IDisposable
  {
    /// <summary>
    /// RunLine looks commands up in this registry, so the plug-in assembly must be loaded into it
    /// before any test runs "ScriptEditor".
    /// </summary>
    readonly Host.CommandRegistry m_registry = new Host.CommandRegistry();
    /// <summary>
    /// A new GUID per instance keeps one test's files apart from another's, and Dispose deletes the
    /// whole folder.
    /// </summary>
    readonly string m_folder = Path.Combine(Path.GetTempPath(), "script-editor-tests-" + Guid.NewGuid().ToString("N"));

    public ScriptEditorTests()
    {
      EtoPlatform.Start();
      RhinoCode.SetDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-tests"));
      Directory.CreateDirectory(m_folder);
      // Loading the runtime's plug-in registers the ScriptEditor commands with this registry; the
      // log it writes goes to TextWriter.Null.
      m_registry.LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
    }

    public void Dispose()
    {
      // Iterates over a copy of the editor list, so the loop does not depend on whether Close
      // changes RCE.Editors while it runs.
      foreach (var rce in RCE.Editors.ToArray())
        rce.Close();
      // The active theme lives outside any one test (ThemesSwitch makes it dark), so it is reset
      // to light before the next test builds its editor.
      ThemeRegistry.TrySetActiveTheme("light");
      Directory.Delete(m_folder, true);
    }

    /// <summary>
    /// Writes the text as a file in this test's folder and returns the full path, ready for
    /// "-ScriptEditor &lt;path&gt;" or for an import beside another script.
    /// </summary>
    string Script(string name, string text)
    {
      var path = Path.Combine(m_folder, name);
      File.WriteAllText(path, text);
      return path;
    }

    /// <summary>
    /// Subscribes to the headless platform's Showing event only while action runs and keeps the
    /// last shown widget of type T. The handler is removed in finally even when action throws, and
    /// null comes back when no such window was shown.
    /// </summary>
    static T Shown<T>(Action action) where T : Window
    {
      T shown = null;
      EventHandler<Eto.Headless.ShowingEventArgs> handler = (s, e) => { if (e.Widget is T t) shown = t; };
      Eto.Headless.HeadlessPlatform.Showing += handler;
      try { action(); }
      finally { Eto.Headless.HeadlessPlatform.Showing -= handler; }
      return shown;
    }

    /// <summary>Types the text one key at a time, as the keyboard does.</summary>
    static void Type(Ed.Eto.EdEditor ed, string text)
    {
      // Each character goes in as its own insertion, so completion and signature help react per
      // keystroke as they would while typing.
      foreach (var c in text)
        ed.InsertText(c.ToString());
    }

    /// <summary>Presses a key in the editor's text area; true when the editor handled it.</summary>
    static bool Press(Ed.Eto.EdEditor ed, Keys keys) => Press(ed.Content, keys);

    /// <summary>Presses a key in a control or window; true when it handled it.</summary>
    static bool Press(Control control, Keys keys)
    {
      var key = new KeyEventArgs(keys, KeyEventType.KeyDown);
      // OnKeyDown is protected on Control, so reflection calls it directly with a KeyDown event;
      // the key goes through the control's own handling without a native window.
      typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(control, new object[] { key });
      // Handled is read back from the same event args, so false means the control left the key
      // unhandled.
      return key.Handled;
    }

    /// <summary>
    /// Polls every 20 ms for up to 20 seconds, then asserts the condition once more, so a timeout
    /// fails the test instead of passing silently.
    /// </summary>
    static void WaitFor(Func<bool> condition)
    {
      var until = DateTime.Now.AddSeconds(20);
      while (!condition() && DateTime.Now < until)
        Thread.Sleep(20);
      Assert.True(condition());
    }

    [Fact]
    public void HostCommandsOpenTheEditor()
    {
      // The plain command must show one Form; Shown captures it so its title can be checked
      // against the single registered editor.
      var window = Shown<Form>(() => m_registry.RunLine("ScriptEditor"));

      Assert.Equal("Script Editor", window.Title);
      var rce = Assert.Single(RCE.Editors);
      Assert.Same(window, rce.Window);
      Assert.Equal(EditorState.Ready, rce.ActiveState.CurrentState);

      var path = Script("hello.cs", "// #! csharp\nConsole.WriteLine(\"hello\");\n");
      // The dash form takes the path on the same line, and the file opens in the existing editor
      // rather than a second one, as the next assert checks.
      m_registry.RunLine("-ScriptEditor " + path);

      Assert.Same(rce, Assert.Single(RCE.Editors));
      Assert.Equal("hello.cs", rce.ActiveState.ActiveCode.Code.Title);
      Assert.Equal("// #! csharp\nConsole.WriteLine(\"hello\");\n", rce.ActiveState.ActiveCode.Control.Text);
    }

    [Fact]
    public void ScriptIsEditedSavedAndRunWithItsOutputAndErrors()
    {
      var path = Script("sum.cs", "// #! csharp\nint a = 2;\nConsole.WriteLine(a + 3);\n");
      m_registry.RunLine("-ScriptEditor " + path);
      var rce = RCE.Editors.Single();
      var editor = rce.ActiveState.ActiveCode;

      // Puts the caret before "3);" so the insertion yields a + 40 + 3, which with a = 2 prints
      // 45.
      editor.Control.CaretIndex = editor.Control.Text.IndexOf("3);");
      editor.Control.InsertText("40 + ");
      Assert.True(editor.IsModified);
      // Saving clears the modified flag and writes the edited text back to the same path.
      Assert.True(rce.Execute("editor.saveCode"));
      Assert.False(editor.IsModified);
      Assert.Equal("// #! csharp\nint a = 2;\nConsole.WriteLine(a + 40 + 3);\n", File.ReadAllText(path));

      Assert.True(rce.Execute("editor.runCode"));
      Assert.Equal("45", rce.Console.Output.Trim());
      Assert.Empty(rce.Console.Problems);

      editor.Control.Text = "// #! csharp\nint a = 2;\nConsole.WriteLine(a +);\n";
      rce.Execute("editor.runCode");
      var problem = Assert.Single(rce.Console.Problems);
      Assert.StartsWith("Error (line 3):", problem);
      Assert.Contains(problem, rce.Console.Output);
      Assert.Equal(3, Assert.Single(editor.Control.Markers).Line);
      Assert.True(rce.ActiveState.NotificationIsError);

      // The error is marked on the statement that failed, not on one before it.
      editor.Control.Text = "// #! csharp\nConsole.WriteLine(\"before\");\nstring s = null;\nConsole.WriteLine(s.Length);\n";
      rce.Execute("editor.runCode");
      Assert.StartsWith("before", rce.Console.Output);
      Assert.StartsWith("Error (line 4):", Assert.Single(rce.Console.Problems));
      Assert.Equal(4, Assert.Single(editor.Control.Markers).Line);
    }

    [Fact]
    public void NewScriptIsSavedWhereTheSaveDialogSaysAndItsTabTakesTheFileName()
    {
      m_registry.RunLine("ScriptEditor");
      var rce = RCE.Editors.Single();
      rce.NewCode("// #! csharp\nConsole.WriteLine(7);\n");
      var path = Path.Combine(m_folder, "seven.cs");

      // Answers the save dialog as a user would: it is given this path and an Ok result, so the
      // save goes ahead.
      EventHandler<Eto.Headless.ShowingEventArgs> answer = (s, e) =>
      {
        if (e.Widget is SaveFileDialog) { e.Handler.Set("FileName", path); e.Result = DialogResult.Ok; }
      };
      Eto.Headless.HeadlessPlatform.Showing += answer;
      // Keys.Application is Eto's platform command modifier, so this is the save shortcut; the
      // new, unsaved code asks for a file name through the dialog answered above.
      try { Assert.True(Press(rce.Window, Keys.Application | Keys.S)); }
      finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }

      Assert.Equal("// #! csharp\nConsole.WriteLine(7);\n", File.ReadAllText(path));
      // The only tab page is renamed to the chosen file's name.
      Assert.Equal("seven.cs", Assert.Single(rce.Window.Children.OfType<TabPage>()).Text);
    }

    [Fact]
    public void PythonScriptRunsFromTheEditorWithItsOutput()
    {
      // The "#! python 3" header selects the Python 3 language; print(2 + 3) writes 5.
      var path = Script("sum.py", "#! python 3\nprint(2 + 3)\n");
      m_registry.RunLine("-ScriptEditor " + path);
      var rce = RCE.Editors.Single();

      Assert.True(rce.Execute("editor.runCode"));

      Assert.Equal("5", rce.Console.Output.Trim());
      Assert.Empty(rce.Console.Problems);
    }

    [Fact]
    public void PythonScriptImportsTheModuleBesideIt()
    {
      Script("helper.py", "def twice(x):\n    return 2 * x\n");
      // helper.py sits in the same folder as main.py, so the import works only if the script's
      // folder is on the module search path; __file__ must also name main.py, giving "42 main.py".
      var path = Script("main.py", "#! python 3\nimport os\nimport helper\nprint(helper.twice(21), os.path.basename(__file__))\n");
      m_registry.RunLine("-ScriptEditor " + path);
      var rce = RCE.Editors.Single();

      Assert.True(rce.Execute("editor.runCode"));

      Assert.Equal("42 main.py", rce.Console.Output.Trim());
    }

    [Fact]
    public void FindAndReplaceWorksOnTheScriptText()
    {
      m_registry.RunLine("ScriptEditor");
      var rce = RCE.Editors.Single();
      var editor = rce.NewCode("// #! csharp\nvar x = 1;\nx = x + 1;\nConsole.WriteLine(x);\n");

      // The form is caught as it is shown; its fields are reached by their control names.
      var form = Shown<FindAndReplaceForm>(() => rce.Execute("editor.findReplace"));
      form.FindChild<TextArea>("findText").Text = "x";
      // "x" occurs four times: in "var x", twice in "x = x + 1" and once in "WriteLine(x)". The
      // count is updated later, hence the wait.
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "4 hits");

      form.FindChild<TextArea>("replaceText").Text = "count";
      // Without replace-all only the first match is replaced, leaving three hits.
      form.FindChild<Button>("replaceBtn").PerformClick();
      WaitFor(() => editor.Control.Text.StartsWith("// #! csharp\nvar count = 1;"));
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "3 hits");

      // With replace-all checked, the remaining three are replaced and the count drops to zero.
      form.FindChild<CheckBox>("replaceAllChk").Checked = true;
      form.FindChild<Button>("replaceBtn").PerformClick();
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "0 hits");
      Assert.Equal("// #! csharp\nvar count = 1;\ncount = count + 1;\nConsole.WriteLine(count);\n", (string)editor.Code.Text);
    }

    [Fact]
    public void FindGoesBackwardAndReplacesByRegularExpression()
    {
      m_registry.RunLine("ScriptEditor");
      var rce = RCE.Editors.Single();
      var editor = rce.NewCode("// #! csharp\nvar ab = 1;\nvar abc = ab;\n");

      var form = Shown<FindAndReplaceForm>(() => rce.Execute("editor.findReplace"));
      form.FindChild<TextArea>("findText").Text = "ab";
      // "ab" is at offsets 17, 29 and 35: the header and its newline take 0 to 12, "var ab" starts
      // at 13 and "var abc = ab" at 25. Finding puts the caret at the first match, 17.
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "3 hits");
      Assert.Equal(17, editor.Control.CaretIndex);

      // Previous: from the first match back round to the last.
      form.FindChild<RadioButtonList>("directionRadioButtonList").SelectedIndex = 0;
      form.FindChild<Button>("findBtn").PerformClick();
      WaitFor(() => editor.Control.CaretIndex == 35);

      // Index 1 switches to regular expressions; "a(b)c" then matches only "abc", and "x$1"
      // rewrites it to "x" followed by the captured "b".
      form.FindChild<RadioButtonList>("useRadioButtonList").SelectedIndex = 1;
      form.FindChild<TextArea>("findText").Text = "a(b)c";
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "1 hit");
      form.FindChild<TextArea>("replaceText").Text = "x$1";
      form.FindChild<CheckBox>("replaceAllChk").Checked = true;
      form.FindChild<Button>("replaceBtn").PerformClick();
      WaitFor(() => (string)editor.Code.Text == "// #! csharp\nvar ab = 1;\nvar xb = ab;\n");
    }

    [Fact]
    public void MatchWholeWordFindsAndReplacesOnlyTheWord()
    {
      m_registry.RunLine("ScriptEditor");
      var rce = RCE.Editors.Single();
      var editor = rce.NewCode("// #! csharp\nvar ab = 1;\nvar abc = ab;\n");

      var form = Shown<FindAndReplaceForm>(() => rce.Execute("editor.findReplace"));
      form.FindChild<TextArea>("findText").Text = "ab";
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "3 hits");
      // Whole-word matching drops the "ab" inside "abc" at 29, leaving 17 and 35.
      form.FindChild<CheckBox>("matchWholeWordChk").Checked = true;
      WaitFor(() => form.FindChild<Label>("hitsLbl").Text == "2 hits");

      // The next whole-word match after the first is at 35, the "ab" after "abc =".
      form.FindChild<Button>("findBtn").PerformClick();
      WaitFor(() => editor.Control.CaretIndex == 35);
      form.FindChild<TextArea>("replaceText").Text = "n";
      form.FindChild<CheckBox>("replaceAllChk").Checked = true;
      form.FindChild<Button>("replaceBtn").PerformClick();
      // Both whole-word "ab"s become "n" while "abc" is left alone.
      WaitFor(() => (string)editor.Code.Text == "// #! csharp\nvar n = 1;\nvar abc = n;\n");
    }

    [Fact]
    public void AutocompleteAndSignatureHelpListWhatTheLanguageGives()
    {
      m_registry.RunLine("ScriptEditor");
      var editor = RCE.Editors.Single().NewCode("// #! csharp\nvar name = \"abc\";\n");
      var ed = editor.Control;
      // The caret goes to the very end, after the declaration's newline, so typing starts a new
      // statement.
      ed.CaretIndex = ed.Text.Length;

      Type(ed, "name.");
      WaitFor(() => ed.HasCompletions);
      // Completion after "name." lists the instance members of string with their kinds;
      // string.Format is static, so it is not among them.
      Assert.Contains(ed.CompletionItems, i => i.label == "Substring" && i.kind == "Method");
      Assert.Contains(ed.CompletionItems, i => i.label == "Length" && i.kind == "Property");
      Assert.DoesNotContain(ed.CompletionItems, i => i.label == "Format");

      // Typing narrows the list: "Subs" selects Substring, and accepting replaces the typed prefix
      // with the full name.
      Type(ed, "Subs");
      Assert.Equal("Substring", ed.SelectedCompletionItem.label);
      ed.AcceptCompletion();
      Assert.EndsWith("name.Substring", ed.Text);

      Type(ed, "(");
      WaitFor(() => ed.HasSignatureHelp);
      // One of the listed overloads must be Substring(int startIndex, int length).
      Assert.Contains(ed.SignatureHelpItems, s => s.parameters.Select(p => p.label).SequenceEqual(new[] { "int startIndex", "int length" }));
      Type(ed, "1,");
      // After "1," the caret is in the second argument, index 1 (length).
      Assert.Equal(1, ed.ActiveParameter);
    }

    [Fact]
    public void CompletionAskedForInAWordCompletesThatWord()
    {
      m_registry.RunLine("ScriptEditor");
      // The text already ends in the partial word "Subs", so Ctrl+Space is the only trigger here.
      var ed = RCE.Editors.Single().NewCode("// #! csharp\nvar name = \"abc\";\nname.Subs").Control;
      ed.CaretIndex = ed.Text.Length;

      Assert.True(Press(ed, Keys.Control | Keys.Space));
      WaitFor(() => ed.HasCompletions);
      // Length is listed though it does not start with "Subs": the whole member list is offered,
      // with Substring selected.
      Assert.Contains(ed.CompletionItems, i => i.label == "Length");
      Assert.Equal("Substring", ed.SelectedCompletionItem.label);

      // Enter accepts the selected item, replacing "Subs" with "Substring" on the last line.
      Press(ed, Keys.Enter);
      Assert.EndsWith("\nname.Substring", ed.Text);
    }

    [Fact]
    public void PythonCompletionListsTheMembersOfAnImportedModule()
    {
      // The file ends mid-expression after "math.", where completion is asked for.
      var path = Script("root.py", "#! python 3\nimport math\nprint(math.");
      m_registry.RunLine("-ScriptEditor " + path);
      var rce = RCE.Editors.Single();
      var ed = rce.ActiveState.ActiveCode.Control;
      ed.CaretIndex = ed.Text.Length;

      Assert.True(Press(ed, Keys.Control | Keys.Space));
      WaitFor(() => ed.HasCompletions);
      // The module's members come with kinds from the language: sqrt as a function and pi as a
      // variable.
      Assert.Contains(ed.CompletionItems, i => i.label == "sqrt" && i.kind == "Function");
      Assert.Contains(ed.CompletionItems, i => i.label == "pi" && i.kind == "Variable");

      Type(ed, "sqr");
      // "sqr" selects sqrt and Enter accepts it; "(16))" then closes both the call and the print.
      Press(ed, Keys.Enter);
      Type(ed, "(16))");
      Assert.EndsWith("\nprint(math.sqrt(16))", ed.Text);

      // F5 on the window runs the script; math.sqrt(16) prints the float 4.0.
      Assert.True(Press(rce.Window, Keys.F5));
      Assert.Equal("4.0", rce.Console.Output.Trim());
      Assert.Empty(rce.Console.Problems);
    }

    [Fact]
    public void PythonCompletionListsTheTypesOfAnImportedHostNamespace()
    {
      var path = Script("geometry.py", "#! python 3\nimport Rhino.Geometry as rg\n");
      m_registry.RunLine("-ScriptEditor " + path);
      var ed = RCE.Editors.Single().ActiveState.ActiveCode.Control;
      ed.CaretIndex = ed.Text.Length;

      Type(ed, "rg.");
      WaitFor(() => ed.HasCompletions);
      // The alias rg names a host namespace, so its types, such as Point3d, are listed as classes.
      Assert.Contains(ed.CompletionItems, i => i.label == "Point3d" && i.kind == "Class");
      Assert.Contains(ed.CompletionItems, i => i.label == "Circle");
    }

    [Fact]
    public void TabIndentsWithSpacesUntilToggledToTabs()
    {
      var path = Script("indent.py", "#! python 3\nif True:\n");
      m_registry.RunLine("-ScriptEditor " + path);
      var rce = RCE.Editors.Single();
      var ed = rce.ActiveState.ActiveCode.Control;
      ed.CaretIndex = ed.Text.Length;

      Assert.True(Press(ed, Keys.Tab));
      // Indenting with spaces is on at the start, so Tab inserts four spaces after "if True:\n".
      Assert.Equal("#! python 3\nif True:\n    ", ed.Text);

      Assert.True(rce.Execute("editor.toggleWhitespaceIndents"));
      // Toggling turns spaces off, and the command's highlight follows the new setting.
      Assert.False(rce.GetCommand("editor.toggleWhitespaceIndents").Highlighted);
      // The key is left to the text area, which types a tab.
      Assert.False(Press(ed, Keys.Tab));
    }

    [Fact]
    public void ThemesSwitch()
    {
      m_registry.RunLine("ScriptEditor");
      var rce = RCE.Editors.Single();
      var editor = rce.NewCode("// #! csharp\nint a = 1;\n");

      // The theme command returns true and switches the shared theme registry, not just this
      // editor.
      Assert.True(rce.Execute("editor.theme.dark"));

      Assert.Same(ThemeRegistry.Find("dark"), ThemeRegistry.ActiveTheme);
      // The text control, the code's appearance and the window's background all follow the dark
      // theme.
      Assert.Equal(Ed.Eto.BuiltInTheme.VisualStudioDark, editor.Control.Theme);
      Assert.Equal(Rhino.Runtime.Code.Display.Appearance.Dark, editor.Theme.Appearance);
      Assert.Equal(ThemeRegistry.ActiveTheme.BackgroundColor, rce.Window.BackgroundColor);
      // Only the active theme's command is highlighted.
      Assert.True(rce.GetCommand("editor.theme.dark").Highlighted);
      Assert.False(rce.GetCommand("editor.theme.light").Highlighted);

      rce.Execute("editor.theme.highContrast");
      // The high contrast theme maps to the text control's black high-contrast built-in theme.
      Assert.Equal(Ed.Eto.BuiltInTheme.HighContrastBlack, editor.Control.Theme);
    }
  }
}
