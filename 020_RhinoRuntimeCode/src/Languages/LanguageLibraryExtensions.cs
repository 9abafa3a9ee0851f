/*
 * Extension helpers that turn libraries into build outputs. TryCompile wraps a library's Compile
 * into a success flag and diagnosis. CompileCSharpLibrary reuses a staged output or stages a
 * module directory and compiles the library's C# sources into a DLL there. TryArchive zips a
 * library's code files. Building the compile request and writing zip entries are private steps of
 * those paths.
 */
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Roslyn;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Uri = System.Uri;

namespace Rhino.Runtime.Code.Languages;

public static class LanguageLibraryExtensions
{
  public static bool TryCompile(this ICompiledLanguageLibrary library, LibraryBuildContext context, out CompileReference compiled, out Diagnosis diagnosis)
  {
    var diagnostics = new List<Diagnostic>();

    diagnosis = null;
    compiled = null;
    try
    {
      compiled = library.Compile(context);
      return true;
    }
    catch (CompileException e)
    {
      // Compiler failures already carry their diagnosis, so it is passed through without logging.
      diagnosis = e.Diagnosis;
      return false;
    }
    catch (Exception e)
    {
      RhinoCode.Logger.Error($"Error compiling library {library} | {e}");
      diagnostics.Add(new Diagnostic("RCODE_LIB03", DiagnosticSeverity.Error, e.Message));
    }

    diagnosis = new Diagnosis(diagnostics);
    return false;
  }

  public static bool TryArchive(this ILanguageLibrary library, string archivePath, out string archive)
  {
    archive = null;

    try
    {
      archive = library.Archive(archivePath);
      return true;
    }
    catch
    {
      // Any failure, including IO errors while writing the zip, is swallowed and archive stays
      // null.
      return false;
    }
  }

  public static CompileReference CompileCSharpLibrary(this ICompiledLanguageLibrary library, LibraryBuildContext context)
  {
    CompileReference reference;

    // A matching staged output is returned without recompiling.
    if (RhinoCode.Stage.LanguageLibraries.TryFindStage(library, context, out var stageReference))
    {
      reference = stageReference;
    }
    else
    {
      if (RhinoCode.Stage.LanguageLibraries.TryStage(library, context, out var stageId, out var moduleDir))
      {
        moduleDir.EnsureDirectory();

        var libraryPath = Path.Combine(moduleDir, library.Name + ".dll");

        if (CSharpCompiler.TryCompile(CreateCSharpLibraryCompilation(library, context), out var compiled, out var diagnosis))
        {
          File.WriteAllBytes(libraryPath, compiled);
          reference = CompileReference.FromCompiledLanguageLibrary(library, libraryPath);
        }
        else
        {
          // The stage is released before throwing, and the compiler's diagnosis travels in the
          // CompileException that TryCompile unpacks.
          RhinoCode.Stage.LanguageLibraries.TryUnStage(library, context);
          throw new CompileException(diagnosis);
        }
      }
      else
      {
        throw new LanguageException("Error staging library");
      }
    }

    return reference;
  }

  private static CSharpCompileRequest CreateCSharpLibraryCompilation(ICompiledLanguageLibrary library, LibraryBuildContext context)
  {
    var guid = Guid.NewGuid();
    // Gives each compilation a distinct assembly name: a library named Utils becomes Utils_ plus
    // the 32 hex digits of a fresh GUID, since the hyphens of the 36-character form are removed.
    var guidHex = guid.ToString().ToLower().Replace("-", string.Empty);
    var assemblyName = library.Name + "_" + guidHex;
    var assemblyVersion = ProjectVersion.NextBuildOf(0, 1).ToVersion();
    var targetFramework = context.TargetFramework;

    var moduleAssemblyBuilder = CSharpCompiler.CreateAssemblyInfoBuilder(guid, assemblyName, assemblyVersion,
      targetFramework, guid, library);

    // The generated assembly-info source is appended after the library's own sources.
    var sources = library.GetSources(context).Append(moduleAssemblyBuilder.GetCompileSource());
    var references = library.GetReferences(context);

    return new CSharpCompileRequest(context, assemblyName, sources, references);
  }

  private static string Archive(this ILanguageLibrary library, string archivePath)
  {
    var parent = library.Base.GetParentUri();
    var archiveFile = Path.Combine(archivePath, library.Name + ".zip");
    using (var stream = new MemoryStream())
    {
      // The archive must be disposed before ToArray, because disposing writes the zip's central
      // directory into the stream.
      using (var archive = new ZipArchive(stream, ZipArchiveMode.Create))
      {
        foreach (var code in library.GetCodes())
          archive.AddZipEntry(parent, code);
      }

      File.WriteAllBytes(archiveFile, stream.ToArray());
    }

    return archiveFile;
  }

  private static void AddZipEntry(this ZipArchive archive, Uri baseUri, ICode entry)
  {
    var entryPath = entry.Uri.ToNormPath();
    // Entry names are relative to the parent of the library's base URI.
    var relativePath = baseUri.GetRelativeUri(entry.Uri).ToString();

    using (var stream = archive.CreateEntry(relativePath).Open())
    {
      byte[] buffer;
      // In-memory text is written as UTF-8 and takes precedence; the file on disk is read only
      // when the code has no text.
      if (entry.HasText())
        buffer = Encoding.UTF8.GetBytes(entry.Text);
      else
        buffer = File.ReadAllBytes(entryPath);

      stream.Write(buffer, 0, buffer.Length);
    }
  }
}
