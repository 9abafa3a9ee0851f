using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Python.Runtime;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Languages.Python
{
  /// <summary>
  /// A Python 3 script. Its text is compiled as a module named after the script's path; inputs
  /// are globals set before the run, outputs the globals read after it.
  /// </summary>
  public sealed class Python3Code : Code
  {
    const string SYNTAX_ERROR = "SyntaxError";

    readonly Python3Language m_language;
    PyObject m_compiled;
    string m_compiledSignature;
    RunContext m_streamContext;

    public Python3Code(Python3Language language) : base(language) => m_language = language;

    /// <summary>
    /// The path tracebacks name for this script.
    /// </summary>
    string ScriptPath => Uri is null ? $"{Id}.py" : Uri.IsFile ? Uri.LocalPath : Uri.ToString();

    public override bool IsCached() => m_compiled is not null && m_compiledSignature == Signature;
    public override bool IsCached(BuildContext context) => IsCached();

    public override void ExpireCache()
    {
      m_compiled = null;
      m_compiledSignature = null;
    }

    protected override void Compile(BuildContext context)
    {
      if (IsCached(context))
        return;

      m_language.EnsureStarted();
      string source = Text;
      if (Text.TryGetTransformed(context, out string transformed))
        source = transformed;

      using (Py.GIL())
      {
        try
        {
          m_compiled = PythonEngine.Compile(source, ScriptPath, RunFlagType.File);
          m_compiledSignature = Signature;
          Diagnostics.Clear();
        }
        catch (PythonException error)
        {
          var diagnostic = ToDiagnostic(error);
          Diagnostics.Set(new[] { diagnostic });
          throw new CompileException(diagnostic, error);
        }
      }
    }

    /// <summary>
    /// A syntax error with the line and column Python gives for it.
    /// </summary>
    Diagnostic ToDiagnostic(PythonException error)
    {
      string message = error.Message;
      int line = 0, column = 0;
      if (error.Value is PyObject value)
      {
        if (value.HasAttr("msg"))
          message = value.GetAttr("msg").ToString();
        if (value.HasAttr("lineno") && !value.GetAttr("lineno").IsNone())
          line = value.GetAttr("lineno").As<int>();
        if (value.HasAttr("offset") && !value.GetAttr("offset").IsNone())
          column = value.GetAttr("offset").As<int>();
      }
      var reference = line > 0 ? new CodeReference(Uri, line, column) : null;
      return reference is null
        ? new Diagnostic(SYNTAX_ERROR, DiagnosticSeverity.Error, message, error)
        : new Diagnostic(SYNTAX_ERROR, DiagnosticSeverity.Error, message, reference, error);
    }

    protected override void Execute(RunContext context)
    {
      if (!IsCached())
        Compile(new BuildContext(context));

      using (Py.GIL())
      using (var scope = Py.CreateScope("__main__"))
      {
        foreach (var name in context.Inputs.Parameters)
          scope.Set(name, context.Inputs.Get(name));

        // A script file runs as Python runs one: it knows its path and imports the modules beside it.
        if (Uri is { IsFile: true })
        {
          scope.Set("__file__", ScriptPath);
          scope.Exec("import sys, os\nif os.path.dirname(__file__) not in sys.path: sys.path.insert(0, os.path.dirname(__file__))\ndel sys, os\n");
        }

        TraceRun(m_tracer, context, new ExecFrameId(ScriptPath), () => scope.Execute(m_compiled));

        foreach (var name in context.Outputs.Parameters)
          if (scope.TryGet(name, out PyObject value))
            context.Outputs.Set(name, ToManaged(value));
      }
    }

    /// <summary>
    /// Python values as the .NET values they stand for; others stay Python objects.
    /// </summary>
    static object ToManaged(PyObject value)
    {
      if (value is null || value.IsNone())
        return null;
      // A bool is an int to Python: it stays a bool.
      if (PyInt.IsIntType(value) && value.GetPythonType().Name != "bool")
      {
        long number = value.As<long>();
        return number >= int.MinValue && number <= int.MaxValue ? (object)(int)number : number;
      }
      // pythonnet's own objects (a .NET namespace module, a bound method) have no .NET value: they stay Python objects.
      try { return value.AsManagedObject(typeof(object)); }
      catch (ArgumentException) { return value; }
    }

    protected override Task ExecuteAsync(RunContext context)
    {
      Execute(context);
      return Task.CompletedTask;
    }

    /// <summary>
    /// A Python error with its traceback, whose frames in this script point at their lines.
    /// </summary>
    protected override ExecuteException ParseException(RunContext context, Exception exception)
    {
      if (exception is CompileException compile)
        return compile.ToPythonExecuteException();

      if (exception is PythonException python)
      {
        string traceback;
        using (Py.GIL())
          traceback = python.Format();
        if (ExecuteTrace.TryParsePythonTrace(this, context.BuildKind, traceback, out var trace))
          return new ExecuteException(python.Message, trace, python);
      }

      return base.ParseException(context, exception);
    }

    /// <summary>
    /// Sends what the script prints to the run's output stream, when it has one.
    /// </summary>
    protected override void BeginStreams(RunContext context)
    {
      if (!context.HasOutputStream)
        return;

      m_language.EnsureStarted();
      m_streamContext = context;
      using (Py.GIL())
      using (var scope = Py.CreateScope())
      {
        scope.Set("__context__", context);
        scope.Exec(
          "import sys\n" +
          "class __ContextStream:\n" +
          "    def __init__(self, context): self.context = context\n" +
          "    def write(self, text): self.context.TryWrite(str(text))\n" +
          "    def flush(self): pass\n" +
          "sys.__rhinocode_stdout__ = sys.stdout\n" +
          "sys.stdout = __ContextStream(__context__)\n");
      }
    }

    protected override void EndStreams(RunContext context)
    {
      if (m_streamContext is null)
        return;

      m_streamContext = null;
      using (Py.GIL())
      using (var scope = Py.CreateScope())
        scope.Exec("import sys\nsys.stdout = sys.__rhinocode_stdout__\n");
    }

    IExecTracer m_tracer;
    protected override void BeginTrace(IExecTracer tracer) => m_tracer = tracer;
    protected override void EndTrace() => m_tracer = null;
  }
}
