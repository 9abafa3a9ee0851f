// Stand-in for the CAD host program: its own Export command, which writes the document through
// the export plug-in registered for the file's extension.
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class ExportCommand : Command
  {
    public override string EnglishName { get { return "Export"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string path = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("File name to export", false, ref path);
      if (rc != Result.Success) return rc;
      if (!doc.Export(path))
      {
        RhinoApp.WriteLine("Export of {0} failed.", path);
        return Result.Failure;
      }
      RhinoApp.WriteLine("Exported {0}.", path);
      return Result.Success;
    }
  }
}
