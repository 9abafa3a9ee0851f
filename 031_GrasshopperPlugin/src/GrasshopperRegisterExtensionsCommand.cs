/*
 * A Rhino test command that calls Grasshopper's plugin utility to register its extensions and then
 * reports success.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class GrasshopperRegisterExtensionsCommand : MRhinoTestCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{010B784B-4CD5-43f5-A2F0-64606FE13F23}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperRegisterExtensions";
    }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      Grasshopper.Plugin.GH_PluginUtil.RegisterGrasshopperExtensions();

      // Success is returned unconditionally, because the registration call gives back no result to
      // check.
      return IRhinoCommand.result.success;
    }
  }
}
