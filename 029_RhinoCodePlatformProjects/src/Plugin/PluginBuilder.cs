/*
 * Generates C# source for a host plug-in, compiles it in memory and writes the assembly to the
 * build folder as Name.rhp. Build finds the project's commands, asks CreateSource for the text,
 * adds that text to the solution and compiles it against GetReferences. The generated classes hold
 * no logic: each command class passes the serialized project and its command id to the
 * ProjectCommand base. Subclasses override CreateSource and GetReferences to build other kinds of
 * plug-in from the same BuildInfo.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Roslyn;
using Rhino.Runtime.Code.Projects;
using RhinoCodePlatform.Projects.Exceptions;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Builds the host plug-in (*.rhp) of a project: one command a command script; each command
  /// carries the project, whose server runs the command's script.
  /// </summary>
  public class PluginBuilder
  {
    protected readonly BuildInfo m_buildInfo;

    public PluginBuilder(BuildInfo buildInfo) => m_buildInfo = buildInfo;

    public void Build(PluginSolution solution, out BuildFile pluginFile, out BuildFile auxiliaryFile)
    {
      auxiliaryFile = null;
      // With no commands the plug-in would be empty, so the build stops before any source is
      // generated or compiled.
      var commands = m_buildInfo.Project.GetCommands().ToArray();
      if (commands.Length == 0)
        throw new NoPluginContentException("The project has no commands");

      string source = CreateSource(commands);
      // The solution only keeps the text here; it is written to disk later, when the solution's
      // Create is called.
      solution.AddFile(m_buildInfo.Name + ".cs", source);

      var request = new CSharpCompileRequest(new BuildContext(), m_buildInfo.Name, new[] { new CompileSource(source, m_buildInfo.Name + ".cs") }, GetReferences());
      // On failure all diagnostic messages are joined with "; " into a single build error, and no
      // file is written.
      if (!CSharpCompiler.TryCompile(request, out byte[] data, out Diagnosis diagnosis))
        throw new ProjectBuildException("Plug-in did not compile: " + string.Join("; ", diagnosis.Select(d => d.Message)));

      Directory.CreateDirectory(m_buildInfo.BuildPath);
      string path = Path.Combine(m_buildInfo.BuildPath, m_buildInfo.Name + ".rhp");
      // Writes over a plug-in left by an earlier build at the same path.
      File.WriteAllBytes(path, data);
      pluginFile = new BuildFile(path);
    }

    /// <summary>
    /// The plug-in's source: its identity, its plug-in class and a command class a command.
    /// </summary>
    protected virtual string CreateSource(IEnumerable<Rhino3DCommand> commands)
    {
      var identity = m_buildInfo.Project.Identity;
      // The whole project is serialized once and the same text is embedded in every command class.
      string projectData = Rhino3DProject.Serialize(m_buildInfo.Project.CreateRhinoProject());
      string ns = m_buildInfo.Name + "Plugin";
      var source = new StringBuilder();
      source.AppendLine($"[assembly: System.Reflection.AssemblyTitle({Literal(identity.Name)})]");
      source.AppendLine($"[assembly: System.Reflection.AssemblyDescription({Literal(identity.Description)})]");
      source.AppendLine($"[assembly: System.Reflection.AssemblyCopyright({Literal(identity.Copyright)})]");
      // The assembly version must be four numbers, so the project version is reduced for it, while
      // the informational version keeps the full text, for example "1.2.3-beta".
      source.AppendLine($"[assembly: System.Reflection.AssemblyVersion({Literal(ToAssemblyVersion(m_buildInfo.Version))})]");
      source.AppendLine($"[assembly: System.Reflection.AssemblyInformationalVersion({Literal(m_buildInfo.Version)})]");
      source.AppendLine($"[assembly: System.Runtime.InteropServices.Guid({Literal(m_buildInfo.PluginId.ToString())})]");
      source.AppendLine($"namespace {ns}");
      source.AppendLine("{");
      source.AppendLine($"  public sealed class {m_buildInfo.Name}PlugIn : RhinoCodePlatform.Projects.Plugin.ProjectPlugIn {{ }}");
      // Classes are named Command0, Command1 and so on; index is already incremented when the
      // constructor line is written, so index - 1 gives the same number as the class name.
      int index = 0;
      foreach (var command in commands)
      {
        source.AppendLine($"  public sealed class Command{index++} : RhinoCodePlatform.Projects.Plugin.ProjectCommand");
        source.AppendLine("  {");
        source.AppendLine($"    public Command{index - 1}() : base({Literal(command.CommandName)}, new System.Guid({Literal(m_buildInfo.PluginId.ToString())}), {Literal(projectData)},");
        source.AppendLine($"      new System.Guid({Literal(command.Id.ToString())})) {{ }}");
        source.AppendLine("  }");
      }
      source.AppendLine("}");
      return source.ToString();
    }

    /// <summary>
    /// The framework, the host's API, the script runtime and this library.
    /// </summary>
    protected virtual IEnumerable<CompileReference> GetReferences()
    {
      // Framework assemblies are looked up next to the assembly of object, and any of them missing
      // from that folder is skipped rather than failing the compile.
      var frameworkDir = Path.GetDirectoryName(typeof(object).Assembly.Location);
      foreach (var name in new[] { "mscorlib.dll", "System.dll", "System.Core.dll", "Facades/netstandard.dll", "Facades/System.Runtime.dll" })
      {
        var path = Path.Combine(frameworkDir, name);
        if (File.Exists(path))
          yield return CompileReference.FromPath(path);
      }
      // These three references let the generated source use the host's plug-in types, the script
      // runtime and the ProjectPlugIn and ProjectCommand base classes.
      yield return CompileReference.FromPath(typeof(Rhino.PlugIns.PlugIn).Assembly.Location);
      yield return CompileReference.FromPath(typeof(RhinoCode).Assembly.Location);
      yield return CompileReference.FromPath(typeof(PluginBuilder).Assembly.Location);
    }

    /// <summary>
    /// Makes a verbatim C# literal, so backslashes need no escaping and only quotes are doubled: He
    /// said "hi" becomes @"He said ""hi""". Null becomes @"".
    /// </summary>
    protected static string Literal(string text) => "@\"" + (text ?? string.Empty).Replace("\"", "\"\"") + "\"";

    /// <summary>
    /// "1.2.3-beta" as the four numbers an assembly version has.
    /// </summary>
    protected static string ToAssemblyVersion(string version)
    {
      // Keeps the leading run of digits and dots, drops empty pieces and takes at most four
      // numbers: "1.2.3-beta" gives "1.2.3", which gives 1, 2 and 3.
      var numbers = new string((version ?? string.Empty).TakeWhile(c => char.IsDigit(c) || c == '.').ToArray())
        .Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries).Take(4).ToList();
      while (numbers.Count < 4)
        numbers.Add("0");
      return string.Join(".", numbers);
    }
  }
}
