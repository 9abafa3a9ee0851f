using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a code source extension filter that has a corresponding language-specification as its target.
  /// </summary>
  /// <seealso cref="LanguageSpec" />
  /// <seealso cref="Storage.StorageExtensionFilter" />
  public sealed class StorageExtensionLanguageSpecifier : StorageExtensionFilter, ILanguageSpecifier
  {
    /// <summary>
    /// Gets the language-specification of this code extension filter.
    /// </summary>
    /// <seealso cref="LanguageIdentity" />
    /// <seealso cref="TargetFramework" />
    /// <seealso cref="TargetArchitecture" />
    public LanguageSpec ExtensionSpec { get; }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionLanguageSpecifier" /> class using the specified parameters.
    /// </summary>
    /// <param name="description">A string used for a user friendly descriptor for this file extension filter.</param>
    /// <param name="extension">The file extension, including the dot.
    /// The extension may be ".*" to capture all file extensions of the
    /// name before the extension dot; If null, empty or whitespace
    /// is provided, then a file extension of ".*" is assumed.</param>
    /// <param name="extensionSpec">The language specification of this <see cref="StorageExtensionLanguageSpecifier"/> instance.</param>
    public StorageExtensionLanguageSpecifier(string description, string extension, LanguageSpec extensionSpec)
      : base(description, extension)
    {
      // Null is refused, so a match never yields a null spec and GetHashCode can call into
      // ExtensionSpec.
      if (extensionSpec is null)
        throw new ArgumentNullException(nameof(extensionSpec));

      ExtensionSpec = extensionSpec;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionLanguageSpecifier" /> class using the specified parameters.
    /// </summary>
    /// <param name="filter">The storage extension filter object.</param>
    /// <param name="extensionSpec">The language specification of this <see cref="StorageExtensionLanguageSpecifier"/> instance.</param>
    public StorageExtensionLanguageSpecifier(StorageExtensionFilter filter, LanguageSpec extensionSpec)
      : base(filter)
    {
      if (extensionSpec is null)
        throw new ArgumentNullException(nameof(extensionSpec));

      ExtensionSpec = extensionSpec;
    }

    /// <summary>
    /// Determines whether the source code can be specified by this instance, and returns the corresponding
    /// language specification if this instance does match the given source code.
    /// </summary>
    /// <param name="icode">The object from which to determine the source code and language specification.</param>
    /// <param name="spec">When this function returns, if a match is found, contains the language specification
    /// corresponding to the source code in terms of its language identity, target architecture, and target framework.
    /// The return value is either a non-empty specification or LanguageSpec.None. This parameter is passed uninitialized.</param>
    /// <returns><c>True</c> if the match is found and the language specification is available; otherwise, <c>false</c></returns>
    /// <seealso cref="LanguageSpec.None" />
    /// <seealso cref="LanguageSpec.IsEmpty" />
    /// <seealso cref="ICode" />
    /// <seealso cref="LanguageIdentity" />
    /// <seealso cref="TargetArchitecture" />
    /// <seealso cref="TargetFramework" />
    public bool Specify(ICode icode, out LanguageSpec spec) => Specify(icode.Uri, out spec);

    /// <summary>
    /// Determines whether the source code can be specified by this instance, and returns the corresponding
    /// language specification if this instance does match the given source code.
    /// </summary>
    /// <param name="uri">The source code uri.</param>
    /// <param name="spec">When this function returns, if a match is found, contains the language specification
    /// corresponding to the source code in terms of its language identity, target architecture, and target framework.
    /// The return value is either a non-empty specification or <see cref="LanguageSpec.None"/>. This parameter is passed uninitialized.</param>
    /// <returns><c>True</c> if the language specifier becomes capable of specifying a match
    /// based on the given data; <c>False</c> if the language specifier is unable to specify
    /// a match based on the given data.</returns>
    /// <seealso cref="LanguageSpec.None" />
    /// <seealso cref="LanguageSpec.IsEmpty" />
    /// <seealso cref="Uri" />
    /// <seealso cref="LanguageIdentity" />
    /// <seealso cref="TargetArchitecture" />
    /// <seealso cref="TargetFramework" />
    public bool Specify(Uri uri, out LanguageSpec spec)
    {
      if (Matches(uri))
      {
        // Every match returns the same ExtensionSpec reference held by this instance.
        spec = ExtensionSpec;
        return true;
      }
      else
      {
        // On no match spec is null, so callers must check the return value before using it.
        spec = null;
        return false;
      }
    }

    #region Pre-defined file specifiers for various languages

    /// <summary>
    /// Static initializers run in textual order. The single specifiers must stay above the arrays
    /// that list them, or those arrays would hold nulls.
    /// </summary>
    public static StorageExtensionLanguageSpecifier Python { get; } =
      new StorageExtensionLanguageSpecifier(PythonFile, LanguageSpec.Python);
    public static StorageExtensionLanguageSpecifier Python2 { get; } =
      new StorageExtensionLanguageSpecifier(Python2File, LanguageSpec.Python2);
    public static StorageExtensionLanguageSpecifier Python3 { get; } =
      new StorageExtensionLanguageSpecifier(Python3File, LanguageSpec.Python3);

    /// <summary>
    /// Python appears in both the Python 2 and Python 3 lists, so a file with its extension matches
    /// either set.
    /// </summary>
    public static IEnumerable<StorageExtensionLanguageSpecifier> Python2Specifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Python, Python2 };
    public static IEnumerable<StorageExtensionLanguageSpecifier> Python3Specifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Python, Python3 };

    public static StorageExtensionLanguageSpecifier CSharp { get; } =
      new StorageExtensionLanguageSpecifier(CSharpFile, LanguageSpec.CSharp);
    /// <summary>
    /// Both C# extensions resolve to the same LanguageSpec.CSharp.
    /// </summary>
    public static StorageExtensionLanguageSpecifier CSharpScript { get; } =
      new StorageExtensionLanguageSpecifier(CSharpScriptFile, LanguageSpec.CSharp);

    public static IEnumerable<StorageExtensionLanguageSpecifier> CSharpSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { CSharp, CSharpScript };

    public static StorageExtensionLanguageSpecifier VisualBasic { get; } =
      new StorageExtensionLanguageSpecifier(VisualBasicFile, LanguageSpec.VisualBasic);

    public static IEnumerable<StorageExtensionLanguageSpecifier> VisualBasicSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { VisualBasic };

    public static StorageExtensionLanguageSpecifier Markdown { get; } =
      new StorageExtensionLanguageSpecifier(MarkdownFile, LanguageSpec.Markdown);

    public static IEnumerable<StorageExtensionLanguageSpecifier> MarkdownSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Markdown };

    public static StorageExtensionLanguageSpecifier PlainTxt { get; } =
      new StorageExtensionLanguageSpecifier(PlainTextFile, LanguageSpec.PlainText);

    public static IEnumerable<StorageExtensionLanguageSpecifier> PlainTextSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { PlainTxt };

    public static StorageExtensionLanguageSpecifier JSON { get; } =
      new StorageExtensionLanguageSpecifier(JSONFile, LanguageSpec.JSON);

    public static IEnumerable<StorageExtensionLanguageSpecifier> JSONSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { JSON };

    public static StorageExtensionLanguageSpecifier Yaml { get; } =
      new StorageExtensionLanguageSpecifier(YamlFile, LanguageSpec.Yaml);
    /// <summary>
    /// Two extensions share one spec: both map to LanguageSpec.Yaml.
    /// </summary>
    public static StorageExtensionLanguageSpecifier Yml { get; } =
      new StorageExtensionLanguageSpecifier(YmlFile, LanguageSpec.Yaml);

    public static IEnumerable<StorageExtensionLanguageSpecifier> YamlSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Yaml, Yml };

    public static StorageExtensionLanguageSpecifier Xml { get; } =
      new StorageExtensionLanguageSpecifier(XmlFile, LanguageSpec.Xml);

    public static IEnumerable<StorageExtensionLanguageSpecifier> XmlSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Xml };

    public static StorageExtensionLanguageSpecifier Ini { get; } =
      new StorageExtensionLanguageSpecifier(IniFile, LanguageSpec.Ini);

    public static IEnumerable<StorageExtensionLanguageSpecifier> IniSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { Ini };

    /// <summary>
    /// All Git dot-file filters share LanguageSpec.GitDotFile; only the matched file pattern
    /// differs.
    /// </summary>
    public static StorageExtensionLanguageSpecifier GitAttributes { get; } =
      new StorageExtensionLanguageSpecifier(GitAttributesFile, LanguageSpec.GitDotFile);
    public static StorageExtensionLanguageSpecifier GitConfig { get; } =
      new StorageExtensionLanguageSpecifier(GitConfigFile, LanguageSpec.GitDotFile);
    public static StorageExtensionLanguageSpecifier GitIgnore { get; } =
      new StorageExtensionLanguageSpecifier(GitIgnoreFile, LanguageSpec.GitDotFile);
    public static StorageExtensionLanguageSpecifier GitModules { get; } =
      new StorageExtensionLanguageSpecifier(GitModulesFile, LanguageSpec.GitDotFile);
    public static StorageExtensionLanguageSpecifier GitKeep { get; } =
      new StorageExtensionLanguageSpecifier(GitKeepFile, LanguageSpec.GitDotFile);
    public static StorageExtensionLanguageSpecifier GitMessage { get; } =
      new StorageExtensionLanguageSpecifier(GitMessageFile, LanguageSpec.GitDotFile);

    public static IEnumerable<StorageExtensionLanguageSpecifier> GitDotFileSpecifiers { get; } =
      new StorageExtensionLanguageSpecifier[] { GitAttributes, GitConfig, GitIgnore, GitModules, GitKeep, GitMessage };

    #endregion

    #region Interface >> IStorageFilter

    public override bool Equals(IStorageFilter other)
    {
      // Base filter equality is required first. A plain filter that is not a specifier is then
      // equal regardless of ExtensionSpec, while two specifiers must also agree on their spec.
      if (base.Equals(other))
      {
        if (other is StorageExtensionLanguageSpecifier cse)
          return ExtensionSpec == cse.ExtensionSpec;
        else
          return true;
      }

      return false;
    }

    /// <summary>
    /// Only ExtensionSpec feeds the hash, so specifiers for different extensions with the same
    /// spec, such as Yaml and Yml, share a hash value.
    /// </summary>
    public override int GetHashCode() => ExtensionSpec.GetHashCode();

    #endregion
  }
}
