/*
 * Copies the geometry of picked objects into a new headless document and exports it to an .nwd
 * file, meshed with quality render-mesh settings. The headless document is then disposed. The
 * active document is not modified.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System.IO;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestHeadlessFileExport : Command
  {
    public TestHeadlessFileExport()
    {
      TheCommand = this;
    }

    ///<summary>The only instance of the TestHeadlessFileExport command.</summary>
    public static TestHeadlessFileExport TheCommand { get; private set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "TestHeadlessFileExport";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      if (GetResult.Object != go.Get())
        return Result.Cancel;

      var headless_doc = RhinoDoc.CreateHeadless(null);
      // Only geometry is copied, so object attributes such as layer or name are not carried into
      // the export.
      foreach (var obj_ref in go.Objects())
        headless_doc.Objects.Add(obj_ref.Geometry());

      var opts = new FileNwdWriteOptions
      {
        MeshingParameters = MeshingParameters.QualityRenderMesh,
        Version = NavisWorksVersion.V16
      };

      // Path.Combine with a single argument returns it unchanged, so the export always writes to
      // one fixed file.
      var path = Path.Combine("C:\\Users\\jdoe\\Desktop\\junk2.nwd");
      // The write options are passed as a dictionary, the form Export takes.
      headless_doc.Export(path, opts.ToDictionary());
      headless_doc.Dispose();

      return Result.Success;
    }
  }
}
