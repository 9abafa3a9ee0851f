using Rhino;
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestHeadlessFileImport : Command
  {
    public TestHeadlessFileImport()
    {
      TheCommand = this;
    }

    ///<summary>The only instance of the TestHeadlessFileImport command.</summary>
    public static TestHeadlessFileImport TheCommand { get; private set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "TestHeadlessFileImport";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Opens the file into a new headless document with default DGN options. The returned
      // document is not kept, so the active document is unchanged.
      var read_options = new FileDgnReadOptions();
      RhinoDoc.OpenHeadless("C:\\Users\\jdoe\\Desktop\\MACH001.dgn", read_options.ToDictionary());
      return Result.Success;
    }
  }
}
