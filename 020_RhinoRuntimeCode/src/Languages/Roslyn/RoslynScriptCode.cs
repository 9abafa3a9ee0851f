using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Reflection.Metadata;
using System.Reflection.Metadata.Ecma335;
using System.Reflection.PortableExecutable;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// A script of a .NET language: its text becomes the body of a method whose locals are the
  /// code's inputs and outputs, is compiled in memory and run. Line numbers of errors are those
  /// of the script text.
  /// </summary>
  public abstract class RoslynScriptCode : Code
  {
    protected const string SCRIPT_TYPE = "__RhinoCodeScript";
    protected const string SCRIPT_METHOD = "__Run";

    protected RoslynScriptCode(ILanguage language) : base(language) { }

    byte[] m_assemblyData;
    string m_assemblySignature;
    MethodInfo m_entry;

    /// <summary>
    /// The path compile errors and stack traces name for the script text.
    /// </summary>
    protected string ScriptPath => $"{Id}.script";

    protected abstract string GetSource(string scriptText);
    protected abstract bool TryCompile(string assemblyName, string source, IEnumerable<CompileReference> references, BuildContext context, out byte[] data, out Diagnosis diagnosis);

    public override bool IsCached() => m_assemblyData is not null && m_assemblySignature == Signature;
    public override bool IsCached(BuildContext context) => IsCached();

    public override void ExpireCache()
    {
      m_assemblyData = null;
      m_assemblySignature = null;
      m_entry = null;
    }

    /// <summary>
    /// The framework assemblies of the running runtime, the code's references, the platforms'
    /// references and the libraries of its restored packages.
    /// </summary>
    protected IEnumerable<CompileReference> GetCompileReferences(BuildContext context)
    {
      var frameworkDir = Path.GetDirectoryName(typeof(object).Assembly.Location);
      var names = new[] { "mscorlib.dll", "System.dll", "System.Core.dll", "Microsoft.CSharp.dll", "Microsoft.VisualBasic.dll", "Facades/netstandard.dll", "Facades/System.Runtime.dll" };
      foreach (var name in names)
      {
        var path = Path.Combine(frameworkDir, name);
        if (File.Exists(path))
          yield return CompileReference.FromPath(path);
      }

      foreach (var reference in References.GetReferences(context.TargetFramework))
        yield return reference;

      // A script compiles against the platforms' API, as libraries do.
      foreach (var reference in RhinoCode.Platforms.GetReferences(context.TargetFramework))
        yield return reference;

      var packages = QueryPackages(context);
      if (packages.TryGetReferences(context.TargetFramework, out var packageRefs))
        foreach (var reference in packageRefs)
          yield return reference;
    }

    protected override void Compile(BuildContext context)
    {
      if (IsCached(context))
        return;

      var source = GetSource(Text);
      var assemblyName = $"RhinoCodeScript_{Id:N}_{DateTime.Now.Ticks}";
      if (!TryCompile(assemblyName, source, GetCompileReferences(context).ToList(), context, out var data, out var diagnosis))
      {
        var errors = diagnosis.Where(d => d.Severity == DiagnosticSeverity.Error).Select(ToScriptDiagnostic).ToList();
        Diagnostics.Set(errors);
        throw new CompileException(errors);
      }

      Diagnostics.Clear();
      m_assemblyData = data;
      m_assemblySignature = Signature;
      m_entry = null;
    }

    /// <summary>
    /// Points a compiler diagnostic at the script's own uri.
    /// </summary>
    Diagnostic ToScriptDiagnostic(Diagnostic diagnostic)
    {
      if (!diagnostic.HasReference)
        return diagnostic;
      return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message, new CodeReference(Uri, diagnostic.Reference.Position));
    }

    protected override void Execute(RunContext context)
    {
      if (!IsCached())
        Compile(new BuildContext(context));

      if (m_entry is null)
      {
        var assembly = Assembly.Load(m_assemblyData);
        m_entry = assembly.GetType(SCRIPT_TYPE, true).GetMethod(SCRIPT_METHOD, BindingFlags.Public | BindingFlags.Static);
      }

      var inputs = new Dictionary<string, object>();
      foreach (var name in context.Inputs.Parameters)
        inputs[name] = context.Inputs.Get(name);
      var outputs = new Dictionary<string, object>();

      TraceRun(m_tracer, context, new ExecFrameId(m_entry), () => m_entry.Invoke(null, new object[] { inputs, outputs }));

      foreach (var output in outputs)
        context.Outputs.Set(output.Key, output.Value);
    }

    /// <summary>
    /// The script line of the exception's frame in the script method, read from the sequence
    /// points of the embedded symbols by the frame's IL offset: runtimes that print no line
    /// numbers (Mono without --debug) still give the offset.
    /// </summary>
    bool TryGetScriptLine(Exception exception, out int line)
    {
      line = 0;
      if (m_assemblyData is null || m_entry is null)
        return false;

      var frame = new System.Diagnostics.StackTrace(exception, false).GetFrames()?
        .FirstOrDefault(f => f.GetMethod() is MethodBase m && m.MetadataToken == m_entry.MetadataToken && m.Module == m_entry.Module);
      int offset = frame?.GetILOffset() ?? -1;
      if (offset < 0)
        return false;

      using var pe = new PEReader(new MemoryStream(m_assemblyData));
      var entry = pe.ReadDebugDirectory().FirstOrDefault(e => e.Type == DebugDirectoryEntryType.EmbeddedPortablePdb);
      if (entry.DataSize == 0)
        return false;

      using var provider = pe.ReadEmbeddedPortablePdbDebugDirectoryData(entry);
      var pdb = provider.GetMetadataReader();
      var method = MetadataTokens.MethodDefinitionHandle(m_entry.MetadataToken);
      foreach (var point in pdb.GetMethodDebugInformation(method).GetSequencePoints())
      {
        if (point.IsHidden || point.Offset > offset)
          continue;
        line = pdb.GetString(pdb.GetDocument(point.Document).Name) == ScriptPath ? point.StartLine : 0;
      }
      return line > 0;
    }

    protected override Task ExecuteAsync(RunContext context)
    {
      Execute(context);
      return Task.CompletedTask;
    }

    /// <summary>
    /// The error of a run with the place in the script it came from, read from the stack trace.
    /// </summary>
    protected override ExecuteException ParseException(RunContext context, Exception exception)
    {
      var reference = CodeReference.Empty;
      var match = Regex.Match(exception.StackTrace ?? string.Empty, Regex.Escape(ScriptPath) + @":(line )?(?<line>\d+)");
      if (match.Success && int.TryParse(match.Groups["line"].Value, out int line))
        reference = new CodeReference(Uri, line);
      else if (TryGetScriptLine(exception, out line))
        reference = new CodeReference(Uri, line);

      var type = exception.GetType().Name;
      var lines = new List<ExecuteTraceLine> { ExecuteTraceLine.FromException($"{type}: {exception.Message}", type, exception.Message) };
      if (reference != CodeReference.Empty)
        lines.Add(ExecuteTraceLine.FromSourceLink($"{ScriptPath}: line {reference.Position}", SCRIPT_METHOD, reference));

      return new ExecuteException(exception.Message, new ExecuteTrace(reference, lines), exception);
    }

    protected override void BeginStreams(RunContext context) { }
    protected override void EndStreams(RunContext context) { }
    IExecTracer m_tracer;
    protected override void BeginTrace(IExecTracer tracer) => m_tracer = tracer;
    protected override void EndTrace() => m_tracer = null;

    /// <summary>
    /// Splits the script into its import lines (kept at the top of the source) and its body.
    /// </summary>
    protected static void SplitImports(string text, Regex importLine, out List<string> imports, out string body, out int bodyLine)
    {
      imports = new List<string>();
      var lines = (text ?? string.Empty).Replace("\r\n", "\n").Split('\n');
      int i = 0;
      for (; i < lines.Length; i++)
      {
        var line = lines[i].Trim();
        // Header lines (language, packages) are not code of the language.
        if (Regex.IsMatch(line, @"^(//|')?\s*#\s*(!|r\b|r:)"))
        {
          lines[i] = string.Empty;
          continue;
        }
        if (line.Length == 0 || line.StartsWith("//") || line.StartsWith("'"))
          continue;
        if (importLine.IsMatch(line))
        {
          imports.Add(line);
          lines[i] = string.Empty;
          continue;
        }
        break;
      }
      body = string.Join("\n", lines);
      bodyLine = 1;
    }
  }
}
