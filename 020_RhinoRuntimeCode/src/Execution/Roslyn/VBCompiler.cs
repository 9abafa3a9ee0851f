/*
 * Compiles Visual Basic compile requests with Roslyn into in-memory assembly bytes, following the
 * same steps as the C# compiler. Sources are parsed with the request's language version and
 * conditional constants, and a DLL compilation is created and emitted with embedded debug
 * information and resources. Diagnostics are returned as a Diagnosis, and Compile throws
 * CompileException when TryCompile reports failure.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Emit;
using Microsoft.CodeAnalysis.VisualBasic;

using Rhino.Runtime.Code.Diagnostics;

using Diagnostic = Rhino.Runtime.Code.Diagnostics.Diagnostic;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  public static class VBCompiler
  {
    public static byte[] Compile(VBCompileRequest cr)
    {
      if (TryCompile(cr, out byte[] data, out Diagnosis diagnosis))
        return data;

      throw new CompileException(diagnosis);
    }

    /// <summary>
    /// data is filled from the stream whether or not emitting succeeded, so callers must check the
    /// return value.
    /// </summary>
    public static bool TryCompile(VBCompileRequest cr, out byte[] data, out Diagnosis diagnosis)
    {
      VisualBasicCompilation cc = CreateVisualBasicCompilation(cr);
      // Embedded debug information, as in the C# compiler: the line of a run's error is read from it.
      EmitOptions emitOpts = new EmitOptions(false, DebugInformationFormat.Embedded, null, null, 0, 0UL, false, default, null, false, true, default, null, null, null);
      using (MemoryStream ms = new MemoryStream())
      using (MemoryStream pdbms = new MemoryStream())
      {
        IEnumerable<ResourceDescription> resources = cr.Resources.Select(r => new ResourceDescription(r.Name, () => new MemoryStream(r.Bytes), true));
        EmitResult result = cc.Emit(ms, null, null, null, resources, emitOpts, null, null, null, null);
        diagnosis = new Diagnosis(result.Diagnostics.Select(d => new Diagnostic(d)));

        ms.Seek(0, SeekOrigin.Begin);
        data = ms.ToArray();

        return result.Success;
      }
    }

    private static VisualBasicCompilation CreateVisualBasicCompilation(VBCompileRequest cr)
    {
      // Each guard becomes a named constant with its value, usable in #If tests.
      VisualBasicParseOptions parseOptions = VisualBasicParseOptions.Default.WithLanguageVersion(cr.LangVersion).WithPreprocessorSymbols(cr.Defines);

      List<SyntaxTree> syntaxTrees = new List<SyntaxTree>();
      foreach (CompileSource source in cr.Sources)
      {
        SyntaxTree st = VisualBasicSyntaxTree.ParseText(source.Text, parseOptions, source.Path, Encoding.UTF8);
        syntaxTrees.Add(st);
      }

      // Unlike C#, only a Debug build kind gives Debug optimization, and AllowOptimize is not
      // read. A Profile request, for example, compiles as Release.
      VisualBasicCompilationOptions options = new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary).
                                             WithOverflowChecks(true).
                                             WithPlatform(Microsoft.CodeAnalysis.Platform.AnyCpu).
                                             WithOptimizationLevel(cr.Kind == BuildKind.Debug ? OptimizationLevel.Debug : OptimizationLevel.Release);
      // This follows the same framework-mismatch rule as the C# compiler.
      if (RhinoCode.GetTargetRuntimeFramework().Kind != cr.TargetFramework.Kind)
        options = options.WithAssemblyIdentityComparer(DesktopAssemblyIdentityComparer.Default);

      return VisualBasicCompilation.Create(cr.AssemblyName, syntaxTrees, cr.BuildMetaRefs(), options);
    }
  }
}
