/*
 * Turns a Visual Basic script into a compilable module and compiles it. GetSource splits off the
 * Imports lines with the pattern, puts them under fixed header lines, and wraps the remaining body
 * in a generated Sub. Inside that Sub, inputs become Object locals read from a dictionary and
 * outputs are written back to another dictionary afterwards. TryCompile passes that text, tagged
 * with ScriptPath, to the VB compiler.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Roslyn;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// A Visual Basic script: Imports lines at its top, then statements. Inputs and outputs are
  /// Object locals (late bound), outputs are read back after the run.
  /// </summary>
  public sealed class VBScriptCode : RoslynScriptCode
  {
    /// <summary>
    /// A line qualifies only if the whole line is Imports followed by names, dots, equals signs or
    /// spaces, in any letter case.
    /// </summary>
    static readonly Regex s_imports = new Regex(@"^Imports\s+[\w.=\s]+$", RegexOptions.IgnoreCase);

    public VBScriptCode(VBLanguage language) : base(language) { }

    protected override string GetSource(string scriptText)
    {
      SplitImports(scriptText, s_imports, out var imports, out var body, out _);

      var source = new StringBuilder();
      // Strict off lets the script call members on Object locals late bound.
      source.AppendLine("Option Strict Off");
      source.AppendLine("Imports System");
      source.AppendLine("Imports System.Collections.Generic");
      foreach (var import in imports)
        source.AppendLine(import);
      source.AppendLine($"Public Module {SCRIPT_TYPE}");
      source.AppendLine($"  Public Sub {SCRIPT_METHOD}(__inputs As IDictionary(Of String, Object), __outputs As IDictionary(Of String, Object))");
      foreach (var input in Inputs)
        source.AppendLine($"    Dim {input.Name} As Object = __inputs(\"{input.Name}\")");
      // Names that are also inputs are skipped because a second Dim would not compile, so such an
      // output starts with its input value.
      foreach (var output in Outputs.Where(o => !Inputs.Any(i => i.Name == o.Name)))
        source.AppendLine($"    Dim {output.Name} As Object = Nothing");
      source.AppendLine($"#ExternalSource(\"{ScriptPath}\", 1)");
      source.AppendLine(body);
      source.AppendLine("#End ExternalSource");
      foreach (var output in Outputs)
        source.AppendLine($"    __outputs(\"{output.Name}\") = {output.Name}");
      source.AppendLine("  End Sub");
      source.AppendLine("End Module");
      return source.ToString();
    }

    protected override bool TryCompile(string assemblyName, string source, IEnumerable<CompileReference> references, BuildContext context, out byte[] data, out Rhino.Runtime.Code.Diagnostics.Diagnosis diagnosis)
    {
      var request = new VBCompileRequest(context, assemblyName, new[] { new CompileSource(source, ScriptPath) }, references);
      return VBCompiler.TryCompile(request, out data, out diagnosis);
    }
  }
}
