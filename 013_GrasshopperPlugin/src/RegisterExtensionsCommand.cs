/*
 * Defines a Rhino test command that asks Grasshopper to register its extensions when run, then
 * reports success.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class RegisterExtensionsCommand : MRhinoTestCommand
  {
    public override Guid CommandUUID() { return new Guid("{010B784B-4CD5-43f5-A2F0-64606FE13F23}"); }
    public override string EnglishCommandName() { return "GrasshopperRegisterExtensions"; }
    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context) {
      // Success is returned once this call comes back; an exception thrown here leaves RunCommand
      // without returning a result.
      Grasshopper.Plugin.GH_PluginUtil.RegisterGrasshopperExtensions();
      return IRhinoCommand.result.success;
  }
  }
}
