/*
 * Copy steps that carry a source path and do any follow-up work on a copied file through Resolve,
 * which reports success. ExternalFileCopy does nothing more, and CopyWithContentsReplace rewrites
 * the file's text in place.
 */
using System;
using System.Collections.Generic;

namespace Commands.Commands.ImportExportSettings
{
  public interface ICopyInstruction
  {
    /// <summary>The file the step copies.</summary>
    public string Path { get; }
    public bool Resolve(string dest);
  }

  public record struct ExternalFileCopy(string Path) : ICopyInstruction
  {
    public readonly bool Resolve(string _)
    {
      return true;
    }
  }

  public record struct CopyWithContentsReplace(string Path, List<(string, string)> Replacements) : ICopyInstruction
  {
    /// <summary>
    /// Reads the file at the given argument rather than at Path. It applies each pair in list
    /// order, so later pairs see earlier output: ("a","b") then ("b","c") turns "a" into "c".
    /// </summary>
    public readonly bool Resolve(string path)
    {
      var text = System.IO.File.ReadAllText(path);
      foreach (var (found, replace) in Replacements)
      {
        text = text.Replace(found, replace);
      }
      System.IO.File.WriteAllText(path, text);
      return true;
    }
  }
}
