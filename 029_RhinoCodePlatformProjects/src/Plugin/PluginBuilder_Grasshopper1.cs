using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Roslyn;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;
using RhinoCodePlatform.GH1;
using RhinoCodePlatform.Projects.Exceptions;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Builds the Grasshopper 1 plug-in (*.gha) of a project's component scripts: its library info
  /// and one component a script, each carrying the project and its script.
  /// </summary>
  public class PluginBuilder_Grasshopper1 : PluginBuilder
  {
    public PluginBuilder_Grasshopper1(BuildInfo buildInfo) : base(buildInfo) { }

    /// <summary>
    /// A component script as the built component carries it, and back.
    /// </summary>
    public static string Serialize(IScriptArchive script)
    {
      // A script read from a file holds its text once it is read.
      if (script.Code is ICodeDeferred deferred)
        deferred.Read();
      return Rhino3DProject.Encrypt(script.Code.Text);
    }

    public static IGrasshopper1Script Deserialize(string scriptData)
    {
      var code = RhinoCode.CreateCode(Rhino3DProject.Decrypt(scriptData));
      // The script of a component uses the host's and the node editor's API.
      code.References.Add(CompileReference.FromPath(typeof(Rhino.RhinoDoc).Assembly.Location));
      code.References.Add(CompileReference.FromPath(typeof(Grasshopper.Kernel.GH_Component).Assembly.Location));
      // The parameters the script declares become the code's, and so the component's.
      var specs = new ScriptParamSpecifier().Specify(code);
      code.Inputs.Add(specs.InputSpecs.Select(p => p.Name));
      code.Outputs.Add(specs.OutputSpecs.Select(p => p.Name));
      return new Grasshopper1Script(code);
    }

    public void Build(PluginSolution solution, out BuildFile gha)
    {
      gha = null;
      if (!m_buildInfo.Project.GetComponentScripts().Any())
        throw new NoPluginContentException("The project has no components");

      string name = m_buildInfo.Name + "Components";
      string source = CreateComponentSource();
      solution.AddFile(name + ".cs", source);

      var request = new CSharpCompileRequest(new BuildContext(), name, new[] { new CompileSource(source, name + ".cs") }, GetReferences());
      if (!CSharpCompiler.TryCompile(request, out byte[] data, out Diagnosis diagnosis))
        throw new ProjectBuildException("Grasshopper plug-in did not compile: " + string.Join("; ", diagnosis.Select(d => d.Message)));

      Directory.CreateDirectory(m_buildInfo.BuildPath);
      string path = Path.Combine(m_buildInfo.BuildPath, m_buildInfo.Name + ".gha");
      File.WriteAllBytes(path, data);
      gha = new BuildFile(path);
    }

    /// <summary>
    /// The library info, and a component class a script of each component source (the source's
    /// folder is the component's sub-category).
    /// </summary>
    protected virtual string CreateComponentSource()
    {
      var project = m_buildInfo.Project;
      var identity = project.Identity;
      string projectData = Rhino3DProject.Serialize(project.CreateGrasshopper1Project());
      var source = new StringBuilder();
      source.AppendLine($"[assembly: System.Reflection.AssemblyTitle({Literal(identity.Name)})]");
      source.AppendLine($"[assembly: System.Reflection.AssemblyVersion({Literal(ToAssemblyVersion(m_buildInfo.Version))})]");
      source.AppendLine($"namespace {m_buildInfo.Name}Components");
      source.AppendLine("{");
      source.AppendLine($"  public sealed class {m_buildInfo.Name}Info : Grasshopper.Kernel.GH_AssemblyInfo");
      source.AppendLine("  {");
      source.AppendLine($"    public override string Name => {Literal(identity.Name)};");
      source.AppendLine($"    public override string Description => {Literal(identity.Description)};");
      source.AppendLine($"    public override string Version => {Literal(m_buildInfo.Version)};");
      source.AppendLine($"    public override System.Guid Id => new System.Guid({Literal(m_buildInfo.PluginId.ToString())});");
      source.AppendLine("  }");
      int index = 0;
      foreach (var componentSource in project.GetComponentSources())
      {
        string subCategory = Path.GetFileName(componentSource.Uri.ToNormPath().TrimEnd('/', '\\'));
        foreach (var script in componentSource.GetScripts(project.GetSupportedComponentSpecs()))
        {
          string title = Path.GetFileNameWithoutExtension(script.Title);
          source.AppendLine($"  public sealed class Component{index++} : RhinoCodePlatform.Projects.Plugin.ProjectComponent");
          source.AppendLine("  {");
          source.AppendLine($"    public Component{index - 1}() : base({Literal(title)}, {Literal(title)}, {Literal(script.Code.Description)}, {Literal(identity.Name)}, {Literal(subCategory)},");
          source.AppendLine($"      new System.Guid({Literal(m_buildInfo.PluginId.ToString())}), {Literal(projectData)}, {Literal(Serialize(script))}) {{ }}");
          source.AppendLine($"    public override System.Guid ComponentGuid => new System.Guid({Literal(ComponentId(subCategory + "/" + title).ToString())});");
          source.AppendLine("  }");
        }
      }
      source.AppendLine("}");
      return source.ToString();
    }

    /// <summary>
    /// A component keeps its id from build to build: it is made from the project's id and the
    /// script's place in the project.
    /// </summary>
    Guid ComponentId(string scriptPath)
    {
      using var md5 = MD5.Create();
      return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(m_buildInfo.PluginId + "/" + scriptPath)));
    }

    /// <summary>
    /// The host plug-in's references, and the node editor with what its types use.
    /// </summary>
    protected override IEnumerable<CompileReference> GetReferences()
    {
      foreach (var reference in base.GetReferences())
        yield return reference;
      var frameworkDir = Path.GetDirectoryName(typeof(object).Assembly.Location);
      foreach (var name in new[] { "System.Drawing.dll", "System.Windows.Forms.dll" })
      {
        var path = Path.Combine(frameworkDir, name);
        if (File.Exists(path))
          yield return CompileReference.FromPath(path);
      }
      yield return CompileReference.FromPath(typeof(Grasshopper.Kernel.GH_Component).Assembly.Location);
    }
  }
}
