using System;
using System.Linq;

using Rhino.Runtime.Code.Collections;
using Rhino.Runtime.Code.Extensions;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// A language spec.
  /// <para>The universe of languages is specified like this: <c>taxonomy:version</c> where
  /// taxonomy is <c>&lt;Developer&gt;.&lt;Language&gt;.&lt;Family&gt;</c>. An example spec:
  /// <c>"*.ironpython.python":"3.0.0"</c>.</para>
  /// <para>The implementation of the <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec.SpecTaxonomy" /> specifies the top taxonomical level as
  /// <c>Developer</c>, the middle level as <c>Implementation</c> and the lowest level as
  /// <c>Family</c>.</para>
  /// <para>A <c>LanguageSpec</c> can use the any-glob placeholder(s) <c>*</c> in the
  /// <c>Developer</c> and <c>Implementation</c> level(s) of the
  /// <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec.SpecTaxonomy" />. The any-glob matches any
  /// <c>Developer</c> and/or <c>Implementation</c>.</para>
  /// <para>A <c>LanguageSpec</c> can use the 2-part version requirement spec: <c>"2.1.*"</c>. This 2-part
  /// version requirement spec matches any version >= "2.1.0" and &lt; "2.2.0".</para>
  /// </summary>
  public class LanguageSpec : RegistryVersionedSpec
  {
    /// <summary>
    /// Try to parse the spec.
    /// <para>If this returns <c>true</c>, the <see cref="T:Rhino.Runtime.Code.Languages.LanguageSpec" /> instance is discoverable in the
    /// <paramref name="parsedSpec" /> variable. Othewise this method returns <c>false</c> and the
    /// <paramref name="parsedSpec" /> variable is <c>null</c>.</para>
    /// </summary>
    /// <param name="spec">The spec</param>
    /// <param name="parsedSpec">The parsed spec</param>
    /// <returns>
    /// <para>
    /// <c>true</c> if the spec was parsed, <c>false</c> if an exception was encountered.
    /// </para>
    /// </returns>
    public static bool TryParse(string spec, out LanguageSpec parsedSpec)
    {
      // Out parameters must be assigned before any return, so all three start as null; on a failed
      // parse parsedSpec stays null.
      parsedSpec = null;
      RegistrySpec.SpecTaxonomy taxonomy = null;
      RegistryVersionedSpec.SpecVersion version = null;
      // Taxonomy and version are parsed together from one "taxonomy:version" string, so no partial
      // spec is built if either part fails.
      if (!RegistryVersionedSpec.TryParse(spec, out taxonomy, out version))
        return false;
      // Only reached after a successful parse, so taxonomy and version are both set here.
      parsedSpec = new LanguageSpec(taxonomy, version);
      return true;
    }

    /// <summary>Gets a dynamic language spec for latest language in this spec's major version.</summary>
    public LanguageSpec LanguageFamilyMajorSpec
    {
      get
      {
        // Builds a new instance on every get. Only Version.Major is kept, so a spec at 3.9.1 gives
        // a requirement built from 3 alone. Developer and implementation are taken through
        // Taxon.OfFamily rather than copied from this spec's Taxon.
        return new LanguageSpec(Taxon.OfFamily, new RegistryVersionedSpec.SpecVersion(Version.Major));
      }
    }

    /// <summary>Gets a dynamic language spec for the latest language in this spec's language family</summary>
    public LanguageSpec LanguageFamilySpec
    {
      get
      {
        // Builds a new instance on every get, with the same family-level taxon as
        // LanguageFamilyMajorSpec but accepting any version.
        return new LanguageSpec(Taxon.OfFamily, RegistryVersionedSpec.SpecVersion.Any);
      }
    }

    /// <summary>Create a language spec</summary>
    [DataConstructor]
    protected LanguageSpec()
    {
    }

    /// <summary>
    /// Create a spec for a <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec.SpecTaxonomy" /> and a
    /// <see cref="T:Rhino.Runtime.Code.Registry.RegistryVersionedSpec.SpecVersion" />
    /// </summary>
    /// <param name="taxonomy">The taxonomy</param>
    /// <param name="version">The version</param>
    public LanguageSpec(RegistrySpec.SpecTaxonomy taxonomy, RegistryVersionedSpec.SpecVersion version)
      : base(taxonomy, version)
    {
    }

    /// <summary>
    /// Create a spec for a <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec.SpecTaxonomy" /> and a
    /// concrete <see cref="T:System.Version" />
    /// </summary>
    /// <param name="taxonomy">The taxonomy</param>
    /// <param name="version">The version</param>
    public LanguageSpec(RegistrySpec.SpecTaxonomy taxonomy, Version version)
      : base(taxonomy, version)
    {
    }

    /// <summary>Create a spec for a taxon and a version string (like <c>"1.0.0"</c>).</summary>
    /// <param name="taxonomy">The taxonomy</param>
    /// <param name="version">The version string</param>
    public LanguageSpec(RegistrySpec.SpecTaxonomy taxonomy, string version)
      : base(taxonomy, (RegistryVersionedSpec.SpecVersion) version)
    {
    }

    /// <summary>Create a spec for a taxonomy string (like <c>"*.*.python"</c>).</summary>
    /// <param name="taxonomy">The taxonomy spec</param>
    public LanguageSpec(string taxonomy)
      : this((RegistrySpec.SpecTaxonomy) taxonomy, RegistryVersionedSpec.SpecVersion.Any)
    {
    }

    /// <summary>Create a spec for a taxonomy string and version requirement spec.</summary>
    /// <param name="taxonomy">The taxonomy string</param>
    /// <param name="version">The version</param>
    public LanguageSpec(string taxonomy, RegistryVersionedSpec.SpecVersion version)
      : this((RegistrySpec.SpecTaxonomy) taxonomy, version)
    {
    }

    /// <summary>Create a spec for a taxonomy and a concrete version</summary>
    /// <param name="taxonomy">The taxonomy</param>
    /// <param name="version">The version</param>
    public LanguageSpec(string taxonomy, Version version)
      : base(taxonomy, version)
    {
    }

    /// <summary>Create a spec for a taxonomy spec and a version string</summary>
    /// <param name="taxonomy">The taxonomy</param>
    /// <param name="version">The version</param>
    public LanguageSpec(string taxonomy, string version)
      : this((RegistrySpec.SpecTaxonomy) taxonomy, (RegistryVersionedSpec.SpecVersion) version)
    {
    }

    /// <summary>Create a copy of a spec.</summary>
    /// <param name="spec">The spec to copy</param>
    public LanguageSpec(LanguageSpec spec)
      : base(spec.Taxon, spec.Version)
    {
    }

    /// <summary>
    /// After the base read, a stored family spelled "gitDotFile" is renamed to the family of
    /// GitDotFile, so older saved data matches the current spec.
    /// </summary>
    public override void Read(IReader reader)
    {
      // The base read must run first, because the check below needs Taxon to be filled in from the
      // reader.
      base.Read(reader);
      // String == is an ordinal, case-sensitive comparison, so only this exact spelling is
      // renamed; every other family is left as read.
      if (!(base.Taxon.Family == "gitDotFile"))
        return;
      base.Taxon = new RegistrySpec.SpecTaxonomy(base.Taxon.Developer, base.Taxon.Implementation, GitDotFile.Taxon.Family);
    }

    /// <summary>The any-version spec</summary>
    public static LanguageSpec Any { get; } = new LanguageSpec();

    /// <summary>The dynamic lastest CPython version spec</summary>
    public static LanguageSpec Python { get; } = new LanguageSpec("*.*.python");

    /// <summary>The dynamic latest IronPython version spec</summary>
    public static LanguageSpec IronPython { get; } = new LanguageSpec("*.ironpython.python");

    /// <summary>The dynamic latest CPython version &lt; 3.0.0 spec</summary>
    public static LanguageSpec Python2 { get; } = new LanguageSpec("*.*.python", "2.*.*");

    /// <summary>The dynamic latest IronPython version &lt; 3.0.0 spec</summary>
    public static LanguageSpec IronPython2 { get; } = new LanguageSpec("*.ironpython.python", "2.*.*");

    /// <summary>The dynamic latest Python version &gt;= 3.0.0 spec</summary>
    public static LanguageSpec Python3 { get; } = new LanguageSpec("*.*.python", "3.*.*");

    /// <summary>The dynamic latest CSharp version spec</summary>
    public static LanguageSpec CSharp { get; } = new LanguageSpec("*.*.csharp");

    /// <summary>The dynamic latest VisualBasic version spec</summary>
    public static LanguageSpec VisualBasic { get; } = new LanguageSpec("*.*.visualbasic");

    /// <summary>The dynamic latest Markdown version spec</summary>
    public static LanguageSpec Markdown { get; } = new LanguageSpec("*.*.markdown");

    /// <summary>The dynamic latest PlainText version spec</summary>
    public static LanguageSpec PlainText { get; } = new LanguageSpec("*.*.text");

    /// <summary>The dynamic latest JSON version spec</summary>
    public static LanguageSpec JSON { get; } = new LanguageSpec("*.*.json");

    /// <summary>The dynamic latest YAML version spec</summary>
    public static LanguageSpec Yaml { get; } = new LanguageSpec("*.*.yaml");

    /// <summary>The dynamic latest XML version spec</summary>
    public static LanguageSpec Xml { get; } = new LanguageSpec("*.*.xml");

    /// <summary>The dynamic latest INI version spec</summary>
    public static LanguageSpec Ini { get; } = new LanguageSpec("*.*.ini");

    /// <summary>The dynamic latest gitdotfile version spec</summary>
    public static LanguageSpec GitDotFile { get; } = new LanguageSpec("*.*.gitdotfile");
  }
}
