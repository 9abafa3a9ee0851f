/*
 * Compiles C# compile requests with Roslyn into in-memory assembly bytes and builds assembly-info
 * sources. TryCompile parses every source with the request's language version and symbols, creates
 * a DLL compilation and emits it with embedded debug information and the request's resources. It
 * then turns Roslyn diagnostics into a Diagnosis, and Compile wraps it to throw CompileException
 * on failure. The two CreateAssemblyInfoBuilder overloads start from the standard attributes and
 * add source identity and source name attributes.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Emit;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Languages;

using Diagnostic = Rhino.Runtime.Code.Diagnostics.Diagnostic;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  public static class CSharpCompiler
  {
    public static byte[] Compile(CSharpCompileRequest cr)
    {
      if (TryCompile(cr, out byte[] data, out Diagnosis diagnosis))
        return data;

      throw new CompileException(diagnosis);
    }

    /// <summary>
    /// data is set from the output stream even when emitting fails, so only the return value tells
    /// whether it holds a usable assembly.
    /// </summary>
    public static bool TryCompile(CSharpCompileRequest cr, out byte[] data, out Diagnosis diagnosis)
    {
      CSharpCompilation cc = CreateCSharpCompilation(cr);
      // Embedded debug information is written into the assembly itself, so the single byte array
      // carries both code and debug data.
      EmitOptions emitOpts = new EmitOptions(false, DebugInformationFormat.Embedded, null, null, 0, 0UL, false, default, null, false, true, default, null, null, null);
      using (MemoryStream ms = new MemoryStream())
      using (MemoryStream pdbms = new MemoryStream())
      {
        // Each resource gets a factory that opens a fresh stream over its bytes whenever Roslyn
        // reads it, and each resource is marked public.
        IEnumerable<ResourceDescription> resources = cr.Resources.Select(r => new ResourceDescription(r.Name, () => new MemoryStream(r.Bytes), true));
        EmitResult result = cc.Emit(ms, null, null, null, resources, emitOpts, null, null, null, null);
        diagnosis = new Diagnosis(result.Diagnostics.Select(d => new Diagnostic(d)));

        ms.Seek(0, SeekOrigin.Begin);
        data = ms.ToArray();

        return result.Success;
      }
    }

    public static CSharpAssemblyInfoBuilder CreateAssemblyInfoBuilder(
      System.Guid id,
      string name,
      System.Version version,
      TargetFramework framework,
      System.Guid sourceId)
    {
      CSharpAssemblyInfoBuilder aBuilder = new CSharpAssemblyInfoBuilder(id, name, version, framework);
      aBuilder.AppendUsing("using Rhino.Runtime.Code.Execution;");
      aBuilder.Append($"[assembly: {nameof(SourceIdentityAttribute)}(\"{sourceId}\")]");
      aBuilder.Append("[assembly: SourceNameAttribute(\"" + name + "\")]");

      return aBuilder;
    }

    /// <summary>
    /// Same as the overload above, except that the source name attribute takes the library's name,
    /// while the title still comes from name.
    /// </summary>
    public static CSharpAssemblyInfoBuilder CreateAssemblyInfoBuilder(
      System.Guid id,
      string name,
      System.Version version,
      TargetFramework framework,
      System.Guid sourceId,
      ICompiledLanguageLibrary library)
    {
      CSharpAssemblyInfoBuilder aBuilder = new CSharpAssemblyInfoBuilder(id, name, version, framework);
      aBuilder.AppendUsing("using Rhino.Runtime.Code.Execution;");
      aBuilder.Append($"[assembly: {nameof(SourceIdentityAttribute)}(\"{sourceId}\")]");
      aBuilder.Append("[assembly: SourceNameAttribute(\"" + library.Name + "\")]");

      return aBuilder;
    }

    private static CSharpCompilation CreateCSharpCompilation(CSharpCompileRequest cr)
    {
      CSharpParseOptions parseOptions = CSharpParseOptions.Default.WithLanguageVersion(cr.LangVersion).WithPreprocessorSymbols(cr.Defines);
      List<SyntaxTree> syntaxTrees = new List<SyntaxTree>();
      foreach (CompileSource source in cr.Sources)
      {
        SyntaxTree st = CSharpSyntaxTree.ParseText(source.Text, parseOptions, source.Path, System.Text.Encoding.UTF8);
        syntaxTrees.Add(st);
      }

      // Release optimization needs both AllowOptimize and a Release build kind. A Profile or Debug
      // request, or any request with AllowOptimize false, compiles as Debug.
      OptimizationLevel oLevel = OptimizationLevel.Debug;
      if (cr.AllowOptimize)
        oLevel = (cr.Kind == BuildKind.Release) ? OptimizationLevel.Release : OptimizationLevel.Debug;

      CSharpCompilationOptions options = new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary).WithOverflowChecks(true).WithPlatform(Microsoft.CodeAnalysis.Platform.AnyCpu).WithOptimizationLevel(oLevel).WithAllowUnsafe(cr.AllowUnsafe);
      // When the request targets a different framework kind than the running one, Roslyn's desktop
      // comparer is used so that references are matched under .NET Framework identity rules.
      if (RhinoCode.GetTargetRuntimeFramework().Kind != cr.TargetFramework.Kind)
        options = options.WithAssemblyIdentityComparer(DesktopAssemblyIdentityComparer.Default);
      return CSharpCompilation.Create(cr.AssemblyName, syntaxTrees, cr.BuildMetaRefs(), options);
    }
  }
}
