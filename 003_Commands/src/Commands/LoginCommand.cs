/*
 * Two commands that log in to and out of the license service through LicenseUtils, each turning
 * the helper's boolean result into Success or Failure. Each constructor stores itself in a static
 * field exposed as Instance, so that property is null until the command is constructed and then
 * refers to the latest instance.
 */
using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.UI;

namespace Commands.Commands
{
  public class LoginCommand : Command
  {
    static LoginCommand _instance;
    public LoginCommand()
    {
      _instance = this;
    }

    ///<summary>The only instance of the LoginCommand command.</summary>
    public static LoginCommand Instance => _instance;

    public override string EnglishName => LOC.COMMANDNAME("Login");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (!LicenseUtils.LoginToCloudZoo())
        return Result.Failure;
      return Result.Success;
    }
  }

  public class LogoutCommand : Command
  {
    static LogoutCommand _instance;
    public LogoutCommand()
    {
      _instance = this;
    }

    ///<summary>The only instance of the LogoutCommand command.</summary>
    public static LogoutCommand Instance => _instance;

    public override string EnglishName => LOC.COMMANDNAME("Logout");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (!LicenseUtils.LogoutOfCloudZoo())
        return Result.Failure;
      return Result.Success;
    }
  }
}
