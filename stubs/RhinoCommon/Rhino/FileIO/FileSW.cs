// Stand-in for the host's SolidWorks file reader: the format's reader is a separate engine that the stand-in does not have.
namespace Rhino.FileIO
{
  public static class FileSW
  {
    /// <summary>Reads the part or assembly file into the document; this stand-in has no reader for the format, so nothing is read.</summary>
    public static bool Read(string filename, RhinoDoc doc, FileSwReadOptions options)
    {
      RhinoApp.WriteLine("No import plug-in reads {0} files.", System.IO.Path.GetExtension(filename ?? string.Empty));
      return false;
    }
  }
}
