/*
 * Registers a Rhino test command that calls GH_PluginUtil to register Grasshopper's extensions.
 */
using System;
using RMA.Rhino;
using Grasshopper.Plugin;

namespace GrasshopperPlugin
{
  public class RegisterExtensionsCommand : MRhinoTestCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{010B784B-4CD5-43f5-A2F0-64606FE13F23}");
    }

    public override string EnglishCommandName()
    { return "GrasshopperRegisterExtensions"; }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      GH_PluginUtil.RegisterGrasshopperExtensions();
      // Success is reported once the registration call returns; only an exception thrown from it
      // ends the command any other way.
      return IRhinoCommand.result.success;
    }
  }
}
