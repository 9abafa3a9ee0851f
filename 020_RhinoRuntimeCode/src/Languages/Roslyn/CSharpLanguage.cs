using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// The C# script language, compiled with Roslyn. A script names it with a "// #! csharp"
  /// header line or a .cs/.csx file.
  /// </summary>
  public sealed class CSharpLanguage : Language<CSharpScriptCode>
  {
    public static LanguageIdentity Identity { get; } = new LanguageIdentity("C#", "mcneel.roslyn.csharp", new Version(9, 0, 0));

    static readonly ILanguageSpecifier[] s_specifiers =
    {
      TextLanguageSpecifier.HashBang,
      new StorageExtensionLanguageSpecifier("C# script", "cs", LanguageSpec.CSharp),
      new StorageExtensionLanguageSpecifier("C# script", "csx", LanguageSpec.CSharp),
    };

    /// <summary>
    /// Registers the language with the runtime, once.
    /// </summary>
    public static void Register(LanguageRegistry registry)
    {
      lock (registry)
        if (registry.OfIdentity(Identity) is null)
          registry.Register(new CSharpLanguage());

      // The packages a .NET script names come from NuGet, the libraries it names by path
      // (#r "path.dll") from the library files.
      lock (RhinoCode.PackageEnvirons)
        foreach (var environs in new IEnvirons[] { NuGetEnvirons.User, LibraryFileEnvirons.User })
          if (RhinoCode.PackageEnvirons.OfIdentity(environs.Id) is null)
            RhinoCode.PackageEnvirons.Register(environs);
    }

    public override LanguageIdentity Id => Identity;
    public override ISupport Support { get; } = new CSharpSupport();
    public override IEnumerable<ILanguageSpecifier> Specifiers => s_specifiers;
    public override CSharpScriptCode CreateCode() => new CSharpScriptCode(this);
    public override LanguageStoredLibrary CreateLibrary(Uri uri) => LanguageStoredLibrary.Empty;
    public override LanguageSourceLibrary CreateLibrary(string name) => LanguageSourceLibrary.Empty;
  }
}
