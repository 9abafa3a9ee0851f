/*
 * Turns C# script text into one compilable source. Imports stay at the top, type declarations move
 * out of the body into the static script class, and the remaining statements become the body of
 * its static run method. That body sits between locals filled from an input dictionary and copies
 * into an output dictionary. #line directives point diagnostics and stack frames back at the
 * script path and the lines of the script text, and the source goes to the C# compiler with
 * optimization off.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Roslyn;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// A C# script: using lines at its top, then statements. Inputs are locals of their type
  /// (dynamic when any type), outputs are object locals read back after the run.
  /// </summary>
  public sealed class CSharpScriptCode : RoslynScriptCode
  {
    /// <summary>
    /// Matches whole trimmed lines such as "using System.IO;" or "using M = System.Math;".
    /// SplitImports lifts them out of the body and leaves blank lines in their place, so the body
    /// keeps the script's line count.
    /// </summary>
    static readonly Regex s_using = new Regex(@"^using\s+[\w.=\s]+;$");

    public CSharpScriptCode(CSharpLanguage language) : base(language) { }

    protected override string GetSource(string scriptText)
    {
      SplitImports(scriptText, s_using, out var imports, out var body, out _);

      // Types the script declares are members of the script class, on their own lines; blanks
      // keep their place in the body.
      var types = CSharpSyntaxTree.ParseText(body, CSharpParseOptions.Default.WithKind(Microsoft.CodeAnalysis.SourceCodeKind.Script))
        .GetCompilationUnitRoot().Members.OfType<BaseTypeDeclarationSyntax>().ToList();
      var typeSources = types.Select(t => $"#line {t.GetLocation().GetLineSpan().StartLinePosition.Line + 1} \"{ScriptPath}\"\n{t}").ToList();
      // Every non-newline character of a declaration becomes a space, so the body keeps the same
      // length and lines and the spans of the other declarations stay valid.
      foreach (var type in Enumerable.Reverse(types))
        body = body.Substring(0, type.SpanStart) + Regex.Replace(type.ToString(), @"[^\n]", " ") + body.Substring(type.Span.End);

      var source = new StringBuilder();
      source.AppendLine("using System;");
      source.AppendLine("using System.Collections.Generic;");
      source.AppendLine("using System.Linq;");
      foreach (var import in imports)
        source.AppendLine(import);
      source.AppendLine($"public static class {SCRIPT_TYPE}");
      source.AppendLine("{");
      source.AppendLine($"  public static void {SCRIPT_METHOD}(IDictionary<string, object> __inputs, IDictionary<string, object> __outputs)");
      source.AppendLine("  {");
      foreach (var input in Inputs)
      {
        // Any-type inputs become dynamic, and nested type names such as Outer+Inner are written
        // Outer.Inner so the cast compiles, e.g. "double x = (double)__inputs["x"];".
        var type = input.ValueType.Type == typeof(object) ? "dynamic" : input.ValueType.Type.FullName.Replace('+', '.');
        source.AppendLine($"    {type} {input.Name} = ({type})__inputs[\"{input.Name}\"];");
      }
      // An output named like an input reuses the input's local, since a second declaration of that
      // name would not compile. Every output is still copied back after the body.
      foreach (var output in Outputs.Where(o => !Inputs.Any(i => i.Name == o.Name)))
        source.AppendLine($"    object {output.Name} = null;");
      source.AppendLine($"#line 1 \"{ScriptPath}\"");
      source.AppendLine(body);
      source.AppendLine("#line default");
      foreach (var output in Outputs)
        source.AppendLine($"    __outputs[\"{output.Name}\"] = {output.Name};");
      source.AppendLine("  }");
      foreach (var typeSource in typeSources)
        source.AppendLine(typeSource);
      source.AppendLine("#line default");
      source.AppendLine("}");
      return source.ToString();
    }

    protected override bool TryCompile(string assemblyName, string source, IEnumerable<CompileReference> references, BuildContext context, out byte[] data, out Rhino.Runtime.Code.Diagnostics.Diagnosis diagnosis)
    {
      var request = new CSharpCompileRequest(context, assemblyName, new[] { new CompileSource(source, ScriptPath) }, references, allowOptimize: false);
      return CSharpCompiler.TryCompile(request, out data, out diagnosis);
    }
  }
}
