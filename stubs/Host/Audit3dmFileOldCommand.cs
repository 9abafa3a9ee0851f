// Stand-in for the CAD host program: its text-only model-file audit command, which prints each chunk of a
// model file (the scripted form of the file audit runs it).
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class Audit3dmFileOldCommand : Command
  {
    public override string EnglishName { get { return "Audit3dmFileOld"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string path = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Name of the file to audit", false, ref path);
      if (rc != Result.Success) return rc;
      path = path.Trim(' ', '"');
      if (!System.IO.File.Exists(path))
      {
        RhinoApp.WriteLine("File not found: {0}", path);
        return Result.Failure;
      }
      using (var text = new Rhino.Runtime.InteropWrappers.StringWrapper())
      {
        bool ok = UnsafeNativeMethods.RhCmn_Audit3dmFileLegacyLog(path, false, text.NonConstPointer);
        RhinoApp.WriteLine(text.ToString());
        return ok ? Result.Success : Result.Failure;
      }
    }
  }
}
