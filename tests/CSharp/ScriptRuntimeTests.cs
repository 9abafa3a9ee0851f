/*
 * Runs scripts through the RhinoCode runtime and checks what comes back. ScriptRuntime.Start sets
 * a folder under the temp path, registers the C#, Visual Basic and Python 3 languages and a local
 * file storage site. It does this once, under a lock, and the test classes of this collection call
 * it from their static constructors. Each test builds code from source whose header line picks the
 * language, declares inputs and outputs, and runs it through the Run helper. Other tests check
 * that compile and runtime errors name their line, and cover assembly lookup, target framework
 * choice, collection change events and debugger watch values.
 */
using System;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages.Python;
using Rhino.Runtime.Code.Languages.Roslyn;
using Rhino.Runtime.Code.Storage.Local;
using Xunit;

namespace Tests
{
  /// <summary>
  /// The runtime the script tests share: its folder, languages and the local storage site. The
  /// tests that use it run one class at a time (RhinoCode's folder and logger are global).
  /// </summary>
  static class ScriptRuntime
  {
    /// <summary>
    /// The xUnit collection name: test classes marked with it run one after another rather than
    /// side by side.
    /// </summary>
    public const string Collection = "RhinoCode";
    /// <summary>
    /// s_lock guards s_started, so the set-up runs once even if two classes start at the same
    /// moment.
    /// </summary>
    static readonly object s_lock = new object();
    static bool s_started;

    public static void Start()
    {
      lock (s_lock)
      {
        if (s_started)
          return;
        // The folder has a fixed name under the system temp path, so repeated runs reuse it.
        RhinoCode.SetDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-tests"));
        CSharpLanguage.Register(RhinoCode.Languages);
        VBLanguage.Register(RhinoCode.Languages);
        Python3Language.Register(RhinoCode.Languages);
        // The console file site is registered only when no local site exists yet, so a site
        // registered earlier is kept.
        if (RhinoCode.StorageSites.LocalSite() is null)
          RhinoCode.StorageSites.Register(new ConsoleFileStorageSite());
        s_started = true;
      }
    }
  }

  [Collection(ScriptRuntime.Collection)]
  public class ScriptRuntimeTests
  {
    /// <summary>
    /// xUnit creates an instance of the class for each test, so this static constructor runs before
    /// the first test and registers the languages before any CreateCode call.
    /// </summary>
    static ScriptRuntimeTests() => ScriptRuntime.Start();

    /// <summary>
    /// Sets each (name, value) pair as an input, then declares every output of the code on the
    /// context without a value, runs the code and returns the context so callers read results with
    /// Outputs.Get.
    /// </summary>
    static RunContext Run(Code code, params (string, object)[] inputs)
    {
      var context = new RunContext("test");
      foreach (var (name, value) in inputs)
        context.Inputs.Set(name, value);
      foreach (var output in code.Outputs)
        context.Outputs.Set(output.Name);
      code.Run(context);
      return context;
    }

    [Fact]
    public void CSharpScriptRunsWithInputsAndOutputs()
    {
      // The "// #! csharp" header selects C#. a and b come from the declared inputs: 2 + 3 gives
      // 5, which is appended as text, so c reads back as the string "5".
      var code = RhinoCode.CreateCode("// #! csharp\nusing System.Text;\nvar sb = new StringBuilder();\nsb.Append(a + b);\nc = sb.ToString();\n");
      code.Inputs.Add("a");
      code.Inputs.Add("b");
      code.Outputs.Add("c");

      var context = Run(code, ("a", 2), ("b", 3));

      Assert.Equal("5", context.Outputs.Get("c"));
    }

    [Fact]
    public void CSharpScriptDeclaresTypesBesideItsStatements()
    {
      // Statements sit between type declarations, and Side is used before its enum is declared:
      // Box().Size 3 times (int)Side.Right 2 gives 6.
      var code = RhinoCode.CreateCode("// #! csharp\nclass Box { public int Size = 3; }\nc = new Box().Size * (int)Side.Right;\nenum Side { Left = 1, Right = 2 }\n");
      code.Outputs.Add("c");

      var context = Run(code);

      Assert.Equal(6, context.Outputs.Get("c"));
    }

    [Fact]
    public void AppliedParamsOfAnotherTypeRebuildTheScript()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nc = a + a;\n");
      RunContext Apply(object a)
      {
        // AutoApplyParams is set and a is not declared on the code; only the context names it, so
        // the code takes its inputs from the context at run time.
        var context = new RunContext("test") { AutoApplyParams = true };
        context.Inputs.Set("a", a);
        context.Outputs.Set("c", null);
        code.Run(context);
        return context;
      }

      // With an int, a + a is 21 + 21 = 42. With a string, the same code yields "ab" + "ab" =
      // "abab", so it was built again for the new type.
      Assert.Equal(42, Apply(21).Outputs.Get("c"));
      Assert.Equal("abab", Apply("ab").Outputs.Get("c"));
    }

    [Fact]
    public void CloneParamsBelongToTheClone()
    {
      var clone = RhinoCode.CreateCode("// #! csharp\nc = 1;\n").Clone();
      // The signature is read before the clone gains an input; adding one must change it.
      var signature = clone.Signature;

      clone.Inputs.Add("a");

      Assert.NotEqual(signature, clone.Signature);
    }

    [Fact]
    public void RemovingAnAbsentItemChangesNothing()
    {
      // The collection starts as {1}. Removing the absent 2 returns false and raises no event;
      // removing 1 returns true and raises one, so changes ends at 1.
      var items = new ConcurrentCollection<int>(new[] { 1 });
      int changes = 0;
      items.CollectionChanged += (sender, args) => changes++;

      Assert.False(items.Remove(2));
      Assert.True(items.Remove(1));
      Assert.Equal(1, changes);
    }

    [Fact]
    public void VisualBasicScriptRunsWithInputsAndOutputs()
    {
      // The Visual Basic header has no comment prefix. 4 * 5 = 20 is appended as text, so c is
      // "20".
      var code = RhinoCode.CreateCode("#! visualbasic\nImports System.Text\nDim sb As New StringBuilder()\nsb.Append(a * b)\nc = sb.ToString()\n");
      code.Inputs.Add("a");
      code.Inputs.Add("b");
      code.Outputs.Add("c");

      var context = Run(code, ("a", 4), ("b", 5));

      Assert.Equal("20", context.Outputs.Get("c"));
    }

    [Fact]
    public void CSharpCompileErrorNamesItsLine()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nint x = 1;\nint y = x +;\n");

      var error = Assert.Throws<CompileException>(() => code.Build(new BuildContext()));

      var diagnostic = error.Diagnosis.First();
      Assert.Equal(3, diagnostic.Reference.Position.LineNumber);
    }

    [Fact]
    public void CSharpRuntimeErrorIsReported()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nint x = 0;\nint y = 10 / x;\n");

      var error = Assert.Throws<ExecuteException>(() => Run(code));

      Assert.IsType<DivideByZeroException>(error.InnerException);
      Assert.Contains(error.Trace, line => line.Text.StartsWith("DivideByZeroException"));
      Assert.Equal(3, error.Trace.Reference.Position.LineNumber);
    }

    [Fact]
    public void VisualBasicCompileAndRuntimeErrorsNameTheirLines()
    {
      var broken = RhinoCode.CreateCode("#! visualbasic\nDim x As Integer = 1\nDim y As Integer = x +\n");
      var compile = Assert.Throws<CompileException>(() => broken.Build(new BuildContext()));
      Assert.Equal(3, compile.Diagnosis.First().Reference.Position.LineNumber);

      var failing = RhinoCode.CreateCode("#! visualbasic\nDim x As Integer = 0\nDim y As Integer = 10 \\ x\n");
      var run = Assert.Throws<ExecuteException>(() => Run(failing));
      Assert.IsType<DivideByZeroException>(run.InnerException);
      Assert.Equal(3, run.Trace.Reference.Position.LineNumber);
    }

    [Fact]
    public void HeaderNamingNoRegisteredLanguageIsRefused()
    {
      // No language named "fortran" is registered, so CreateCode throws instead of returning code.
      Assert.Throws<Rhino.Runtime.Code.Languages.LanguageMissingException>(() => RhinoCode.CreateCode("#! fortran\nx = 1\n"));
    }

    [Fact]
    public void PlatformsFindAnAssemblyByItsBareName()
    {
      // A bare name with no extension resolves to the .dll file, which must exist on disk.
      Assert.True(RhinoCode.Platforms.TryGetAssemblyPath("Rhino.Runtime.Code", out string path));
      Assert.Equal("Rhino.Runtime.Code.dll", Path.GetFileName(path));
      Assert.True(File.Exists(path));
      // A native library nothing ships (the editor's SVG renderer here) is not found.
      Assert.False(RhinoCode.Platforms.TryGetAssemblyPath("resvg_rhino.dll", out _));
    }

    [Fact]
    public void LoadedAssemblyIsFoundByItsDottedName()
    {
      Assert.True(AssemblyPathResolver.TryGetGetLoadedAssembly("Rhino.Runtime.Code", out string path));
      Assert.Equal("Rhino.Runtime.Code.dll", Path.GetFileName(path));
    }

    [Fact]
    public void Net48LineTargetsTheNetFramework()
    {
      // A "// net48" line after the header makes GetTargetFramework report the .NET Framework
      // kind.
      var code = RhinoCode.CreateCode("// #! csharp\n// net48\nint x = 1;\n");

      Assert.Equal(TargetFramework.Kinds.NETFramework, BuildOptions.GetTargetFramework(code).Kind);
    }

    [Fact]
    public void RetargetedOptionsDropTheOldFrameworkGuard()
    {
      // The new options target .NET Core 8.0 but are built from options for the latest .NET
      // Framework; the NETFRAMEWORK compile guard must not carry over.
      var options = new BuildOptions(TargetFramework.NETCore(8, 0), new BuildOptions(TargetFramework.LatestNETFramework));

      Assert.DoesNotContain(options.CompileGuards, g => g.Identifier == "NETFRAMEWORK");
    }

    [Fact]
    public void Python3ScriptRunsWithInputsAndOutputs()
    {
      // math.gcd(12, 18) is 6 and 6 > 5 is True, which reads back as the .NET bool true.
      var code = RhinoCode.CreateCode("#! python 3\nimport math\nc = math.gcd(a, b)\nd = c > 5\n");
      code.Inputs.Add("a");
      code.Inputs.Add("b");
      code.Outputs.Add("c");
      code.Outputs.Add("d");

      var context = Run(code, ("a", 12), ("b", 18));

      Assert.Equal(6, context.Outputs.Get("c"));
      Assert.Equal(true, context.Outputs.Get("d"));
    }

    [Fact]
    public void Python3ScriptRunsAsTheMainModule()
    {
      // The script runs with __name__ set to '__main__', so main() is called and c is 5.
      var code = RhinoCode.CreateCode("#! python 3\ndef main():\n    return 5\nif __name__ == '__main__':\n    c = main()\n");
      code.Outputs.Add("c");

      var context = Run(code);

      Assert.Equal(5, context.Outputs.Get("c"));
    }

    [Fact]
    public void Python3RuntimeErrorNamesItsLine()
    {
      var code = RhinoCode.CreateCode("#! python 3\nx = 0\ny = 10 / x\n");

      var error = Assert.Throws<ExecuteException>(() => Run(code));

      Assert.Equal(3, error.Trace.Reference.Position.LineNumber);
      Assert.Contains(error.Trace, line => line.Text.StartsWith("ZeroDivisionError"));
    }

    [Fact]
    public void Python3SyntaxErrorNamesItsLine()
    {
      var code = RhinoCode.CreateCode("#! python 3\nx = 1\ny = (x +\n");

      var error = Assert.Throws<CompileException>(() => code.Build(new BuildContext()));

      Assert.Equal(3, error.Diagnosis.First().Reference.Position.LineNumber);
    }

    [Fact]
    public void WatchedVariableIsModifiedOnlyWhenItsValueChanges()
    {
      var list = new System.Collections.Generic.List<int> { 1, 2 };
      var watch = new Rhino.Runtime.Code.Execution.Debugging.DebugExpressionVariableResult(new ExecVariable("xs", list));
      Assert.Equal("xs", watch.Expression.ExpressionString);

      // WithValue returns the same watch while the list holds the same values. After 3 is added it
      // returns a new result marked modified, whose expansion has one "[" entry per element, three
      // in all.
      Assert.Same(watch, watch.WithValue(new ExecVariable("xs", list)));
      list.Add(3);
      var changed = watch.WithValue(new ExecVariable("xs", list));
      Assert.NotSame(watch, changed);
      Assert.True(changed.IsModified);
      Assert.Equal(3, changed.Expand().Count(r => r.Expression.ExpressionString.StartsWith("[")));
    }

    [Fact]
    public void WatchedVariableIsReadAsItsBaseType()
    {
      var variable = new ExecVariable("xs", new System.Collections.Generic.List<int> { 1 });

      // A List<int> reads as IEnumerable because it implements it, but not as string.
      Assert.True(variable.TryGetValue(out System.Collections.IEnumerable items));
      Assert.Single(items);
      Assert.False(variable.TryGetValue(out string _));
    }

    [Fact]
    public void Python3PrintGoesToTheRunOutputStream()
    {
      var code = RhinoCode.CreateCode("#! python 3\nprint('hello', 1 + 2)\n");
      var stream = new MemoryStream();

      code.Run(new RunContext("test") { OutputStream = stream });

      // print joins its arguments with a space and ends with a newline, written to the run's
      // OutputStream and decoded here as UTF-8.
      Assert.Equal("hello 3\n", System.Text.Encoding.UTF8.GetString(stream.ToArray()));
    }
  }
}
