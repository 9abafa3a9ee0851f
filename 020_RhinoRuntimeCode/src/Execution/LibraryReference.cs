using Rhino.Runtime.Code.Languages;

using IO = System.IO;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents and encapsulates a full, unique reference to a library.
/// </summary>
internal class LibraryReference : CompileReference
{
    /// <summary>
    /// Gets the embedded language library.
    /// </summary>
    public ICompiledLanguageLibrary Library { get; }

    /// <summary>
    /// Creates a new instance.
    /// </summary>
    /// <param name="library">The compile output.</param>
    /// <param name="path">The backing file path.</param>
    public LibraryReference(ICompiledLanguageLibrary library, string path)
    {
        Library = library;
        // This reads the assembly name from the file's metadata, so the path must point to a
        // readable managed assembly or construction throws.
        Name = System.Reflection.AssemblyName.GetAssemblyName(path).Name;
        Path = path;
        // The file check happens once here and is not refreshed if the file is later created or
        // deleted.
        PathExists = IO.File.Exists(Path);
        IsLibrary = true;
    }

    /// <summary>
    /// Gets a unique and cache-safe string signature
    /// of the backing file.
    /// </summary>
    public override string Signature
    { get => Library.Signature; }
}
