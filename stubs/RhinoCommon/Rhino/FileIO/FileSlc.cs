// Stand-in for the host's SLC writer: slice contours are not modelled here (plain failure: false).
namespace Rhino.FileIO
{
  public static class FileSlc
  {
    public static bool Write(string filename, RhinoDoc doc, FileSlcWriteOptions options) { return false; }
  }
}
