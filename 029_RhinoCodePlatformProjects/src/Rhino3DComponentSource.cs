using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using RhinoCodePlatform.GH1;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// A folder of scripts that become the components of the built Grasshopper plug-in.
  /// </summary>
  public class Rhino3DComponentSource : Rhino3DProjectCode
  {
    [DataConstructor]
    protected Rhino3DComponentSource() { }

    public Rhino3DComponentSource(Uri uri) : base(uri) { }

    /// <summary>
    /// The scripts of the folder in the given languages.
    /// </summary>
    public IEnumerable<IScriptArchive> GetScripts(LanguageSpec specs)
    {
      string folder = Uri?.ToNormPath();
      if (folder is null || !Directory.Exists(folder))
        yield break;

      foreach (var file in Directory.GetFiles(folder).OrderBy(f => f, StringComparer.Ordinal))
      {
        var entry = new StorageEntry(file.ToUri());
        if (!LanguageSpec.Any.Equals(entry.LanguageSpec) && specs.Matches(entry.LanguageSpec))
          yield return new ScriptArchive(entry);
      }
    }

    /// <summary>
    /// The source as a build packs it.
    /// </summary>
    public Rhino3DComponentSource CreateBuildComponentSource() => (Rhino3DComponentSource)Clone();
  }
}
