// Stand-in for the CAD host's file export plug-in base: the host writes a document through the
// loaded export plug-in that offers the file's extension.
using System.IO;
using System.Linq;

namespace Rhino.PlugIns
{
  public abstract class FileExportPlugIn : PlugIn
  {
    protected abstract FileTypeList AddFileTypes(FileIO.FileWriteOptions options);
    protected abstract WriteFileResult WriteFile(string filename, int index, RhinoDoc doc, FileIO.FileWriteOptions options);

    /// <summary>The file types the plug-in offers.</summary>
    internal FileTypeList FileTypes => AddFileTypes(new FileIO.FileWriteOptions());
    /// <summary>Called by the host's document: the first loaded export plug-in offering the extension writes the file.</summary>
    /// <summary>Whether a loaded export plug-in writes files with the extension.</summary>
    internal static bool OffersExtension(string extension)
    {
      if (string.IsNullOrEmpty(extension)) return false;
      foreach (var plugin in Loaded.OfType<FileExportPlugIn>().ToList())
        if (plugin.AddFileTypes(new FileIO.FileWriteOptions()).IndexOf(extension) >= 0) return true;
      return false;
    }
    internal static bool WriteDocument(RhinoDoc doc, string path, FileIO.FileWriteOptions options)
    {
      var extension = Path.GetExtension(path);
      if (string.IsNullOrEmpty(extension)) return false;
      foreach (var plugin in Loaded.OfType<FileExportPlugIn>().ToList())
      {
        int index = plugin.AddFileTypes(options).IndexOf(extension);
        if (index < 0) continue;
        var rc = plugin.WriteFile(path, index, doc, options);
        RhinoApp.WriteLine("{0}: {1}", Path.GetFileName(path), rc);
        return rc == WriteFileResult.Success;
      }
      RhinoApp.WriteLine("No export plug-in writes {0} files.", extension);
      return false;
    }
  }
}
