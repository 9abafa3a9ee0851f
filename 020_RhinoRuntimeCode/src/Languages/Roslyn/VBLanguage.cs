using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// The Visual Basic script language, compiled with Roslyn. A script names it with a "#! vb"
  /// header line (after a comment mark) or a .vb file.
  /// </summary>
  public sealed class VBLanguage : Language<VBScriptCode>
  {
    public static LanguageIdentity Identity { get; } = new LanguageIdentity("Visual Basic", "mcneel.roslyn.visualbasic", new Version(16, 9, 0));

    static readonly ILanguageSpecifier[] s_specifiers =
    {
      TextLanguageSpecifier.HashBang,
      new StorageExtensionLanguageSpecifier("Visual Basic script", "vb", LanguageSpec.VisualBasic),
    };

    /// <summary>
    /// Registers the language with the runtime, once.
    /// </summary>
    public static void Register(LanguageRegistry registry)
    {
      lock (registry)
        if (registry.OfIdentity(Identity) is null)
          registry.Register(new VBLanguage());

      // The packages a .NET script names come from NuGet, the libraries it names by path
      // (#r "path.dll") from the library files.
      lock (RhinoCode.PackageEnvirons)
        foreach (var environs in new IEnvirons[] { NuGetEnvirons.User, LibraryFileEnvirons.User })
          if (RhinoCode.PackageEnvirons.OfIdentity(environs.Id) is null)
            RhinoCode.PackageEnvirons.Register(environs);
    }

    public override LanguageIdentity Id => Identity;
    public override IEnumerable<ILanguageSpecifier> Specifiers => s_specifiers;
    public override VBScriptCode CreateCode() => new VBScriptCode(this);
    public override LanguageStoredLibrary CreateLibrary(Uri uri) => LanguageStoredLibrary.Empty;
    public override LanguageSourceLibrary CreateLibrary(string name) => LanguageSourceLibrary.Empty;
  }
}
