/*
 * Hidden command that asks Rhino to refresh its license state and always reports success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class ValidateLicense : Command
  {
    public override string EnglishName => LOC.COMMANDNAME(nameof(ValidateLicense));
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoApp.RefreshRhinoLicense();
      return Result.Success;
    }
  }
}
