/*
 * Turns on corruption testing for .NET-managed breps and meshes and warns that detected corruption
 * throws CorruptGeometryException; this command only ever sets the flag to true.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestCorruption : Command
  {
    public override string EnglishName => "TestCorruption";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      CommonObject.PerformCorruptionTesting = true;
      RhinoApp.WriteLine("Rhino will test breps and meshes managed by .NET corruption that will crash Rhino.");
      RhinoApp.WriteLine("If corruption is detected, a .NET CorruptGeometryException will be thrown.");
      return Result.Success;
    }
  }
}
