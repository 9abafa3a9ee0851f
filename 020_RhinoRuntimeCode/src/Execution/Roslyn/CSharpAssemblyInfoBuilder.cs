/*
 * Generates C# source holding assembly-level attributes. Using directives and attribute lines go
 * into two separate buffers. The constructor fills in the identity, title, version and
 * target-framework attributes, and callers may append more of either kind. GetCompileSource joins
 * the usings first and the attributes after, since C# requires using directives to come before
 * attribute declarations.
 */
using System;

using System.Text;

namespace Rhino.Runtime.Code.Execution.Roslyn
{
  public class CSharpAssemblyInfoBuilder
  {
    public Guid Id { get; }

    public string Title { get; }

    public Version Version { get; }

    /// <summary>
    /// Gives each builder a fresh random Guid for the assembly's Guid attribute.
    /// </summary>
    public CSharpAssemblyInfoBuilder(string title, Version version, TargetFramework framework)
      : this(Guid.NewGuid(), title, version, framework)
    {
    }

    protected readonly StringBuilder m_usings = new StringBuilder();
    protected readonly StringBuilder m_statements = new StringBuilder();

    public CSharpAssemblyInfoBuilder(Guid id, string title, Version version, TargetFramework framework)
    {
      Id = id;
      Title = title;
      Version = version;

      // One version string feeds all three version attributes. For example, new Version(1, 2, 3)
      // is written as 1.2.3 in each of them.
      string versionString = Version.ToString();
      string idString = Id.ToString();

      m_usings.AppendLine("using System;");
      m_usings.AppendLine("using System.Reflection;");
      m_usings.AppendLine("using System.Runtime.Versioning;");
      m_usings.AppendLine("using System.Runtime.InteropServices;");

      m_statements.AppendLine("[assembly: ComVisible(false)]");
      m_statements.Append("[assembly: Guid(\"").Append(idString).AppendLine("\")]");

      m_statements.Append("[assembly: AssemblyTitle(\"").Append(Title).AppendLine("\")]");
      m_statements.Append("[assembly: AssemblyVersion(\"").Append(versionString).AppendLine("\")]");
      m_statements.Append("[assembly: AssemblyFileVersion(\"").Append(versionString).AppendLine("\")]");
      m_statements.Append("[assembly: AssemblyInformationalVersion(\"").Append(versionString).AppendLine("\")]");

      // The display name depends on the framework kind. Unknown kinds fall through to the .NET
      // case, and NETStandard leaves the display name empty. The closing quote is appended after
      // the switch for every kind.
      m_statements.Append("[assembly: TargetFramework(\"").Append(framework.GetTargetFrameworkAttributeString()).Append("\", FrameworkDisplayName = \"");
      switch (framework.Kind)
      {
      default:
      case TargetFramework.Kinds.NETCore:
        m_statements.Append(".NET ").Append(framework.GetVersionString());
        break;

      case TargetFramework.Kinds.NETFramework:
        m_statements.Append(".NET Framework ").Append(framework.GetVersionString());
        break;

      case TargetFramework.Kinds.NETStandard:
        break;
      }

      m_statements.AppendLine("\")]");
    }

    public void AppendUsing(string usingStatement)
    {
      m_usings.AppendLine(usingStatement);
    }

    public void Append(string statement)
    {
      m_statements.AppendLine(statement);
    }

    public virtual CompileSource GetCompileSource()
    {
      var strbuilder = new StringBuilder();
      strbuilder.Append(m_usings);
      strbuilder.Append(m_statements);

      return new CompileSource(strbuilder.ToString());
    }
  }
}
