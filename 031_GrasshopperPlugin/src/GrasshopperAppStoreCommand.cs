/*
 * Registers a Rhino test command that runs Grasshopper's app store routine and turns its boolean
 * outcome into a success or failure result.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class GrasshopperAppStoreCommand : MRhinoTestCommand
  {
    public override System.Guid CommandUUID()
    {
      // Rhino keys the command by this constant identifier, so changing it makes a different
      // command.
      return new Guid("{8EF44C9A-4F1F-49ad-8263-9A44E2CF41A6}");
    }

    public override string EnglishCommandName()
    { return "GrasshopperAppStore"; }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      bool success = Grasshopper.Plugin.Commands.RunAppStoreCommand();
      return (success) ? IRhinoCommand.result.success : IRhinoCommand.result.failure;
    }
  }
}
