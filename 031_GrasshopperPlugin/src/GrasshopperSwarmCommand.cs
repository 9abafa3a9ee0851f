/*
 * Registers a Rhino test command that hands work to Grasshopper's swarm routine and maps its
 * boolean outcome to a Rhino success or failure result.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class GrasshopperSwarmCommand : MRhinoTestCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{60ED5932-2348-4410-A17C-EE7115E14789}");
    }

    public override string EnglishCommandName()
    { return "GrasshopperSwarm"; }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      bool success = Grasshopper.Plugin.Commands.RunGrasshopperSwarmCommand();
      return (success) ? IRhinoCommand.result.success : IRhinoCommand.result.failure;
    }
  }
}
